''' <summary>
''' Checks SentCierreCaja.CierreCaja against the test database through the shared Datos helpers.
''' xUnit builds a new instance for each test, so the constructor resets the closing, balance,
''' branch and audit tables and reseeds branch 3 and the currency rates before every test. Each test
''' seeds rows, calls one method, and compares the rows it reads back, flattened by Filas or Leer,
''' to expected text.
''' </summary>
Public Class CierreCajaPrueba

    Private ReadOnly caja As New SentCierreCaja.CierreCaja()

    Sub New()
        BaseDatos.Iniciar()
        BaseDatos.Vaciar("CAJACIERRE", "CAJASALDO", "SUCURSAL", "AUDITORIAMOVIMIENTO")
        BaseDatos.Ejecutar("INSERT INTO SUCURSAL(CODSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES(3, 'CENTRAL', 1)")
        Cotizaciones()
    End Sub

    ' Register 2's later closing must not count for register 1.
    <Fact>
    Public Sub RealizarCierre_GrabaCabeceraSaldosYAuditoria()
        Cierre(1, 1, 1, New Date(2024, 3, 10))
        Saldo(1, 1, 100000) : Saldo(1, 2, 50) : Saldo(1, 3, 0)
        Cierre(2, 2, 1, New Date(2024, 3, 12))
        Saldo(2, 1, 777)

        ' The last argument 3 is the branch seeded in the constructor, and the audit row must
        ' carry its name CENTRAL.
        Assert.True(caja.RealizarCierre(1, 5, 7, 1, "15/03/2024", Grilla(1, "1.234.567,89"), 3))

        Assert.Equal("1;5;7;1;10/03/2024;15/03/2024", Filas("SELECT NUMCAJA, CODCOBRADOR, CODUSUARIO, CODEMPRESA, FECAPERTURA, FECCIERRE FROM CAJACIERRE WHERE NUMCIERRE = 3"))
        ' Currency 1 takes the grid's rates and amount over the carried opening of 100000.
        ' Currency 2 keeps its stored rates 7000 and 7100, with 50 carried and 0 at closing.
        ' Currency 3, carried with 0, is expected to get no row.
        Assert.Equal("1;7500,5;7600;100000;1234567,89 | 2;7000;7100;50;0",
                     Filas("SELECT CODMONEDA, COTIZACION1, COTIZACION2, SALDOINICIAL, SALDOCIERRE FROM CAJASALDO WHERE NUMCIERRE = 3 ORDER BY CODMONEDA"))
        ' The expected NUMERO text keeps its leading space.
        Assert.Equal("CENTRAL; Cierre Nro.: 3;DOLAR", Filas("SELECT SUCURSAL, NUMERO, MONEDA FROM AUDITORIAMOVIMIENTO"))
    End Sub

    ' With nothing carried over, the audit row names the grid's currency.
    <Fact>
    Public Sub RealizarCierre_PrimerCierreAbreConSuFechaYSaldoCero()
        Assert.True(caja.RealizarCierre(1, 5, 7, 1, "15/03/2024", Grilla(1, "1.000"), 3))

        Assert.Equal("1;15/03/2024;15/03/2024;0;1000", Filas("SELECT C.NUMCIERRE, FECAPERTURA, FECCIERRE, SALDOINICIAL, SALDOCIERRE FROM CAJACIERRE C, CAJASALDO S WHERE C.NUMCIERRE = S.NUMCIERRE"))
        Assert.Equal("CENTRAL;GUARANIES", Filas("SELECT SUCURSAL, MONEDA FROM AUDITORIAMOVIMIENTO"))
    End Sub

    <Fact>
    Public Sub VerificarCierre_ComparaConElUltimoCierreDeLaCaja()
        Cierre(1, 1, 1, New Date(2024, 3, 10))
        Cierre(2, 1, 1, New Date(2024, 3, 12))

        Assert.True(caja.VerificarCierre(1, 1, "15/03/2024", ">"))
        Assert.False(caja.VerificarCierre(1, 1, "11/03/2024", ">"))
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_UltimaCotizacionDeCadaMoneda()
        ' No rows are seeded here. The rates come from Cotizaciones in the constructor, and
        ' currency 3 is left out because it belongs to company 2.
        Assert.Equal("DOLAR;7300;7400;10/03/2024 | GUARANIES;1;1;10/03/2024", Leer(caja.RecorrerCotizacion(1)))
    End Sub

    ' A collection processed that day whose credit-invoice row has no cash income yet.
    <Fact>
    Public Sub ValidarRendicionCobranza_CobranzasSinIngresoDelDia()
        BaseDatos.Vaciar("COBRANZAS", "CAJAFACTURASCREDITO")
        BaseDatos.Ejecutar("INSERT INTO COBRANZAS(CODCOBRANZA, CODEMPRESA, MON_CODMONEDA, CODFORCOBRO, FECHAPROCESO) VALUES(1, 1, 1, 2, @P0)", New Date(2024, 3, 15))
        BaseDatos.Ejecutar("INSERT INTO CAJAFACTURASCREDITO(CODCOBRANZA, MON_CODMONEDA, CODFORCOBRO) VALUES(1, 1, 2)")

        ' The collection was processed on 15/03, so only that day finds it.
        Assert.True(caja.ValidarRendicionCobranza("15/03/2024", 1))
        Assert.False(caja.ValidarRendicionCobranza("16/03/2024", 1))
    End Sub

    ' A cash sale of that day (MODALIDADPAGO 0, ESTADO 0) not yet collected.
    <Fact>
    Public Sub ValidarCobroFacturas_VentasContadoSinCobrarDelDia()
        BaseDatos.Vaciar("VENTAS", "CAJAFACTURASCOBRADAS")
        BaseDatos.Ejecutar("INSERT INTO VENTAS(CODVENTA, CODEMPRESA, FECHAVENTA, MODALIDADPAGO, ESTADO) VALUES(1, 1, @P0, 0, 0)", New Date(2024, 3, 15))

        Assert.True(caja.ValidarCobroFacturas("15/03/2024", 1))
        Assert.False(caja.ValidarCobroFacturas("16/03/2024", 1))
    End Sub

End Class
