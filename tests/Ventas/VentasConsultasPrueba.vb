''' <summary>
''' Exercises the read-only query methods of SentVentas2.Ventas against a sale seeded by
''' Semilla.Venta, checking the DataTables they return column by column. Each test gets a fresh
''' database through BaseDatos.Iniciar, because xUnit builds a new class instance for every Fact. It
''' then seeds a sale and queries either by the returned sale code or, for the payment queries, by
''' the cash income code read back from CAJAFACTURASCOBRADAS. The expected values are exactly what
''' the seeding writes, so any change to Semilla must be mirrored here.
''' </summary>
Public Class VentasConsultasPrueba

    Private ReadOnly ventas As New SentVentas2.Ventas

    Public Sub New()
        BaseDatos.Iniciar()
    End Sub

    ''' <summary>
    ''' Reads CODINGRESO with no WHERE clause, so it relies on the seeded sale leaving a single row
    ''' in CAJAFACTURASCOBRADAS.
    ''' </summary>
    Private Shared Function Ingreso() As Long
        Return CLng(BaseDatos.Valor("SELECT CODINGRESO FROM CAJAFACTURASCOBRADAS"))
    End Function

    <Fact>
    Public Sub DsRecorrerCodigoListaLasVentasDeLaEmpresa()
        Dim cod As Long = Semilla.Venta()

        Dim t As DataTable = ventas.DsRecorrerCodigo(1)

        ' The expected array holds only the seeded code, so any extra sale returned for argument 1
        ' fails the test.
        Assert.Equal({cod}, t.Rows.Cast(Of DataRow).Select(Function(r) CLng(r("CODVENTA"))).ToArray())
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionDaLaVentaConSusNombresYElCobro()
        Dim cod As Long = Semilla.Venta()

        Dim r As DataRow = ventas.DsRecorrerDescripcion(cod).Rows(0)

        Assert.Equal({"0010020000006", "15/03/2024", "PEREZ, JUAN", "ANA", "CENTRAL", "FAC", "GS", "MINORISTA", "ASUNCION"},
                     {r("NUMVENTA"), r("FECHAVENTA"), r("NOMBRECLIENTE"), r("DESVENDEDOR"), r("DESSUCURSAL"), r("NUMTIPOCOMPRO"), r("NUMMONEDA"), r("DESLISTA"), r("DIRENVIO")})
        Assert.Equal(22000D, CDec(r("IMPORTECOBRO")))
        Assert.Equal(0D, CDec(r("VUELTO")))
    End Sub

    <Fact>
    Public Sub DsRecorrerDetalleDaLasLineasDeLaVentaOElPresupuesto()
        Dim cod As Long = Semilla.Venta()

        Dim t As DataTable = ventas.DsRecorrerDetalle(cod)
        Assert.Equal({"ARROZ", "AZUCAR"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("DESPRODUCTO").ToString).ToArray())
        ' Row 1 is the AZUCAR line, product 2, sold with quantity 3, the same line VentasPrueba
        ' reads back from VENTASDETALLE.
        Assert.Equal({3D, 11D}, {CDec(t.Rows(1)("CANTIDAD")), CDec(t.Rows(1)("COHEFICIENTE"))})

        ' The two-argument overload returns budget lines, and its CODPRESUPUESTO 7 is the same
        ' budget DsRecorrerPresupuestoVenta links to the seeded sale.
        t = ventas.DsRecorrerDetalle(7, 1)
        Assert.Equal({"ARROZ", "AZUCAR"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("DESPRODUCTO").ToString).ToArray())
        Assert.Equal({7D, 3D, 4000D, 1D}, {CDec(t.Rows(1)("CODPRESUPUESTO")), CDec(t.Rows(1)("CANTIDAD")), CDec(t.Rows(1)("PRECIOVENTANETO")), CDec(t.Rows(1)("MONEDAPRESUPUESTO"))})
    End Sub

    <Fact>
    Public Sub DsRecorrerFormasCobroDaLasFormasDelIngreso()
        Semilla.Venta()

        Dim t As DataTable = ventas.DsRecorrerFormasCobro(Ingreso())

        ' The forms are compared in order, so the query must keep cash, cheque, card and credit
        ' note in that sequence. Row 1 is the cheque, whose 5000 also appears in
        ' CAJACHEQUESRECIBIDOS.
        Assert.Equal({"EFE", "CHE", "TAR", "NCR"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("NUMFORCOBRO").ToString).ToArray())
        Assert.Equal(5000D, CDec(t.Rows(1)("IMPORTEFORMACOBRO")))
        Assert.Equal("GS", t.Rows(1)("MONEDA"))
    End Sub

    <Fact>
    Public Sub DsRecorrerChequeDaElChequeConSuBanco()
        Semilla.Venta()

        Dim r As DataRow = ventas.DsRecorrerCheque(Ingreso()).Rows(0)

        Assert.Equal({"B1", "BANCO UNO", "445566", "PEREZ JUAN", "30/04/2024"}, {r("NUMBANCO"), r("DESBANCO"), r("NUMCHEQUE"), r("LIBRADOR"), r("VENCIMIENTO")})
        ' Cheque, card and credit note carry CODFORMACOBRO 2, 3 and 4, matching their positions in
        ' the forms list.
        Assert.Equal(2D, CDec(r("CODFORMACOBRO")))
    End Sub

    <Fact>
    Public Sub DsRecorrerTarjetaDaLaTarjeta()
        Semilla.Venta()

        Dim r As DataRow = ventas.DsRecorrerTarjeta(Ingreso()).Rows(0)

        Assert.Equal({"VISA", "4111"}, {r("DESTARJETA"), r("NUMTARJETA")})
        Assert.Equal(3D, CDec(r("CODFORMACOBRO")))
    End Sub

    <Fact>
    Public Sub DsRecorrerNotaCreditoDaLaNota()
        Semilla.Venta()

        Dim r As DataRow = ventas.DsRecorrerNotaCredito(Ingreso()).Rows(0)

        Assert.Equal("NC-0009", r("NUMNOTACREDITO"))
        Assert.Equal(4D, CDec(r("CODFORMACOBRO")))
    End Sub

    <Fact>
    Public Sub DsRecorrerCuotasDaLasCuotasDeLaVenta()
        ' Argument "1" seeds a credit sale, which writes instalments instead of cash rows. Two
        ' instalments of 11000 make up the 22000 total.
        Dim cod As Long = Semilla.Venta("1")

        Dim t As DataTable = ventas.DsRecorrerCuotas(cod)

        Assert.Equal(2, t.Rows.Count)
        ' Picks the instalment by its CUOTA value rather than by position, so the check does not
        ' depend on row order.
        Dim r As DataRow = t.Select("CUOTA = 2")(0)
        Assert.Equal(11000D, CDec(r("IMPORTE")))
        Assert.Equal(#5/15/2024#, CDate(r("VENCIMIENTO")))
    End Sub

    <Fact>
    Public Sub DsRecorrerPresupuestoVentaDaElPresupuestoDeLaVenta()
        Dim cod As Long = Semilla.Venta()

        Dim r As DataRow = ventas.DsRecorrerPresupuestoVenta(cod).Rows(0)

        Assert.Equal({"PRE", "P-7"}, {r("COMPROBANTE"), r("NUMPRESUPUESTO")})
        Assert.Equal(7D, CDec(r("CODPRESUPUESTO")))
    End Sub

End Class
