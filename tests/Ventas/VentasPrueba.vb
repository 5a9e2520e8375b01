''' <summary>
''' Exercises the writing methods of SentVentas2.Ventas, covering insert through Semilla.Venta,
''' eliminar, Anular, CambiarDatos, ActualizaPromedioComision and ModificarComision. Each test reads
''' the resulting tables back with raw SQL through BaseDatos. Every test starts from
''' BaseDatos.Iniciar, seeds one sale, then checks the sale row, stock in PRODUCTOSUCURSAL, the cash
''' tables, instalments in FACTURACOBRAR and audit rows in AUDITORIAMOVIMIENTO. Amounts are passed
''' as text in both "22.000" and "1.234,56" form, so the tests also fix how the methods read
''' thousands and decimal separators. Expected codes and stock levels follow from the state Iniciar
''' and Semilla set up.
''' </summary>
Public Class VentasPrueba

    Public Sub New()
        BaseDatos.Iniciar()
    End Sub

    ''' <summary>
    ''' Converts every scalar with CDec so it compares against the D literals in the assertions,
    ''' whatever numeric type the column has.
    ''' </summary>
    Private Shared Function N(ByVal sql As String) As Decimal
        Return CDec(BaseDatos.Valor(sql))
    End Function

    ' The rows a cash sale leaves in the cash tables, counted together.
    Private Const FilasCaja As String = "SELECT (SELECT COUNT(*) FROM CAJAINGRESOS) + (SELECT COUNT(*) FROM CAJAFACTURASCOBRADAS) + (SELECT COUNT(*) FROM CAJAFORMACOBRO) + " &
        "(SELECT COUNT(*) FROM CAJACHEQUESRECIBIDOS) + (SELECT COUNT(*) FROM CAJATARJETAS) + (SELECT COUNT(*) FROM CAJANOTACREDITO)"

    <Fact>
    Public Sub InsertarVentaContadoGuardaVentaStockCajaYAuditoria()
        Dim cod As Long = Semilla.Venta()

        ' The new sale takes code 11, next after the existing sale 10 that
        ' EliminarBorraLaVentaYSuCaja checks is left alone.
        Assert.Equal(11L, cod)
        Dim v As DataRow = BaseDatos.Tabla("SELECT NUMVENTA, NUMVENTATIMBRADO, FECHAVENTA, MODALIDADPAGO, TOTALGRAVADA, ESTADO FROM VENTAS WHERE CODVENTA = 11").Rows(0)
        Assert.Equal("0010020000006", v("NUMVENTA"))
        Assert.Equal("6", v("NUMVENTATIMBRADO").ToString.Trim)
        Assert.Equal(Semilla.Fecha, CDate(v("FECHAVENTA")))
        Assert.Equal(22000D, CDec(v("TOTALGRAVADA")))
        ' ULTIMO ends at 6, the same number stored in NUMVENTATIMBRADO, so the counter is advanced
        ' to the number just used.
        Assert.Equal(6D, N("SELECT ULTIMO FROM DETPC"))
        Dim d As DataTable = BaseDatos.Tabla("SELECT CODPRODUCTO, CANTIDADVENTA, PRECIOVENTANETO, PORCENCOMI FROM VENTASDETALLE WHERE CODVENTA = 11 ORDER BY LINEANUMERO")
        ' Flattened line by line: product 1 with quantity 2, price 5000, commission 1.5, then
        ' product 2 with 3, 4000, 2. So 2×5000 + 3×4000 = 22000, the TOTALGRAVADA above.
        Assert.Equal({1D, 2D, 5000D, 1.5D, 2D, 3D, 4000D, 2D}, d.Rows.Cast(Of DataRow).SelectMany(Function(r) r.ItemArray.Select(Function(x) CDec(x))).ToArray())
        ' Stock drops by the sold quantity: product 1 goes from 10 to 8 and product 2 from 0 to
        ' -3, so stock may go negative. AnularDevuelveElStockYMarcaEstado1 shows the same starting
        ' levels being restored.
        Assert.Equal(8D, N("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 1 AND CODSUCURSAL = 1"))
        Assert.Equal(-3D, N("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 2 AND CODSUCURSAL = 1"))
        ' Cash income linked to the sale, with its four forms of payment.
        Assert.Equal(11D, N("SELECT CF.CODVENTA FROM CAJAFACTURASCOBRADAS CF INNER JOIN CAJAINGRESOS CI ON CF.CODINGRESO = CI.CODINGRESO WHERE CI.TIPOINGRESO = 0"))
        ' The four forms add up to the sale total: cheque 5000, card 4000 and credit note 3000
        ' leave 10000 in cash.
        Assert.Equal(22000D, N("SELECT SUM(IMPORTE) FROM CAJAFORMACOBRO"))
        Assert.Equal(4D, N("SELECT COUNT(*) FROM CAJAFORMACOBRO"))
        Dim ch As DataRow = BaseDatos.Tabla("SELECT CODFORMACOBRO, NUMCHEQUE, IMPORTE, FECHAVCTO, LIBRADOR FROM CAJACHEQUESRECIBIDOS").Rows(0)
        ' Each column is turned into text so that one array comparison covers decimal, date and
        ' string columns.
        Assert.Equal({"2", "445566", "5000", "30/04/2024", "PEREZ JUAN"}, {CDec(ch(0)).ToString("0"), ch(1), CDec(ch(2)).ToString("0"), CDate(ch(3)).ToString("dd/MM/yyyy"), ch(4)})
        Assert.Equal(4000D, N("SELECT IMPORTE FROM CAJATARJETAS WHERE CODFORMACOBRO = 3 AND NUMTARJETA = '4111'"))
        ' The credit note takes the voucher type marked NCREDITO.
        Assert.Equal(2D, N("SELECT CODCOMPROBANTE FROM CAJANOTACREDITO WHERE CODFORMACOBRO = 4 AND NUMNOTACREDITO = 'NC-0009' AND IMPORTE = 3000"))
        ' A cash sale creates no instalments.
        Assert.Equal(0D, N("SELECT COUNT(*) FROM FACTURACOBRAR"))
        Assert.Equal(7D, N("SELECT CODPRESUPUESTO FROM VENTASPRESUPUESTO WHERE CODVENTA = 11"))
        ' Packs both user codes into one number: 56 means USUDESCUENTO 5 and USUAUT 6, which holds
        ' only while USUAUT is a single digit.
        Assert.Equal(56D, N("SELECT USUDESCUENTO * 10 + USUAUT FROM AUTORIZACIONDESCUENTO WHERE CODVENTA = 11"))
        Assert.Equal(1D, N("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE NUMERO = '0010020000006' AND ALTA = 1"))
    End Sub

    <Fact>
    Public Sub InsertarVentaCreditoGuardaCuotasSinCaja()
        Dim cod As Long = Semilla.Venta("1")

        Dim t As DataTable = BaseDatos.Tabla("SELECT CODNUMEROCUOTA, FECHAVCTO, IMPORTECUOTA, SALDOCUOTA, CODCLIENTE, CODPRODUCTO FROM FACTURACOBRAR WHERE CODVENTA = " & cod & " ORDER BY CODNUMEROCUOTA")
        Assert.Equal(2, t.Rows.Count)
        Assert.Equal(#5/15/2024#, CDate(t.Rows(1)("FECHAVCTO")))
        ' Row 1 is instalment 2: amount 11000, balance still equal to the amount, client 1 and
        ' product 1.
        Assert.Equal({2D, 11000D, 11000D, 1D, 1D}, {t.Rows(1)(0), t.Rows(1)(2), t.Rows(1)(3), t.Rows(1)(4), t.Rows(1)(5)}.Select(Function(x) CDec(x)).ToArray())
        Assert.Equal(1D, N("SELECT MODALIDADPAGO FROM VENTAS WHERE CODVENTA = " & cod))
        ' A credit sale writes nothing to any of the six cash tables, yet stock still falls by 3
        ' as in the cash sale.
        Assert.Equal(0D, N(FilasCaja))
        Assert.Equal(-3D, N("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 2 AND CODSUCURSAL = 1"))
    End Sub

    <Fact>
    Public Sub InsertarLeeLosTotalesConPuntoDeMiles()
        Dim cod As Long = Semilla.Venta(gravada:="22.000")

        ' "22.000" must come back as 22000, with the dot read as a thousands separator.
        Assert.Equal(22000D, N("SELECT TOTALGRAVADA FROM VENTAS WHERE CODVENTA = " & cod))
    End Sub

    <Fact>
    Public Sub EliminarBorraLaVentaYSuCaja()
        Dim cod As Long = Semilla.Venta()

        Assert.True(New SentVentas2.Ventas().eliminar(cod, 1, Semilla.Tabla("CodProducto", {1}, {2}), Semilla.Tabla("CUOTA"), 1, 1, "0010020000006", 1, 1, 1, "22.000", "1", "1", 0, "15/03/2024", 0))

        ' The detail and budget link are counted across the whole table, so no line of the deleted
        ' sale may survive.
        Assert.Equal(0D, N("SELECT (SELECT COUNT(*) FROM VENTAS WHERE CODVENTA = " & cod & ") + (SELECT COUNT(*) FROM VENTASDETALLE) + (SELECT COUNT(*) FROM VENTASPRESUPUESTO)"))
        Assert.Equal(0D, N(FilasCaja))
        ' Only the seeded sale is removed. Sale 10 stays, and one audit row is marked as a
        ' deletion.
        Assert.Equal(1D, N("SELECT COUNT(*) FROM VENTAS WHERE CODVENTA = 10"))
        Assert.Equal(1D, N("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE BAJA = 1"))
    End Sub

    <Fact>
    Public Sub AnularDevuelveElStockYMarcaEstado1()
        Dim cod As Long = Semilla.Venta()

        ' Quantities arrive as comma-decimal text. Restoring 2 and 3 takes product 1 from 8 back
        ' to 10 and product 2 from -3 back to 0.
        Assert.True(New SentVentas2.Ventas().Anular(cod, 1, Semilla.Tabla("Codproducto,cantidad", {1, "2,00"}, {2, "3,00"}), Semilla.Tabla("CUOTA"), 1, 1, "0010020000006", 1, "1", "1", "15/03/2024", 1, "PEREZ, JUAN", "22.000", 1))

        Assert.Equal(1D, N("SELECT ESTADO FROM VENTAS WHERE CODVENTA = " & cod))
        Assert.Equal(10D, N("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 1 AND CODSUCURSAL = 1"))
        Assert.Equal(0D, N("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 2 AND CODSUCURSAL = 1"))
        Assert.Equal(4D, N("SELECT CANTIDAD FROM PRODUCTOSUCURSAL WHERE CODPRODUCTO = 1 AND CODSUCURSAL = 2"))
        ' Annulling removes the cash rows and the budget link but keeps both detail lines, with
        ' ESTADO 1 marking the sale.
        Assert.Equal(0D, N(FilasCaja))
        Assert.Equal(0D, N("SELECT COUNT(*) FROM VENTASPRESUPUESTO"))
        Assert.Equal(2D, N("SELECT COUNT(*) FROM VENTASDETALLE WHERE CODVENTA = " & cod))
    End Sub

    <Fact>
    Public Sub CambiarDatosCambiaLaFechaOElVendedor()
        Dim cod As Long = Semilla.Venta()
        Dim ventas As New SentVentas2.Ventas

        ' With last argument 0 the new date is applied and vendor 2 is ignored. The second call,
        ' with 1, applies vendor 2 and leaves the date unchanged.
        Assert.True(ventas.CambiarDatos(cod, 1, 1, 1, "0010020000006", 1, "1", "1", "15/03/2024", "PEREZ, JUAN", "22.000", 1, 1, "20/03/2024", 2, 0))
        Dim v As DataRow = BaseDatos.Tabla("SELECT FECHAVENTA, CODVENDEDOR FROM VENTAS WHERE CODVENTA = " & cod).Rows(0)
        Assert.Equal(#3/20/2024#, CDate(v(0)))
        Assert.Equal(1D, CDec(v(1)))

        Assert.True(ventas.CambiarDatos(cod, 1, 1, 1, "0010020000006", 1, "1", "1", "20/03/2024", "PEREZ, JUAN", "22.000", 1, 1, "25/03/2024", 2, 1))
        v = BaseDatos.Tabla("SELECT FECHAVENTA, CODVENDEDOR FROM VENTAS WHERE CODVENTA = " & cod).Rows(0)
        Assert.Equal(#3/20/2024#, CDate(v(0)))
        Assert.Equal(2D, CDec(v(1)))
        ' Each call writes one audit row naming the client, so two calls leave two.
        Assert.Equal(2D, N("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE DETALLE = 'CAMBIO DE DATOS DE FACTURAS DEL CLIENTE : PEREZ, JUAN'"))
    End Sub

    <Fact>
    Public Sub ActualizaPromedioComisionGuardaElImporte()
        Dim cod As Long = Semilla.Venta()

        ' "1.234,56" must be stored as 1234.56: dot as thousands separator, comma as decimal.
        Assert.True(New SentVentas2.Ventas().ActualizaPromedioComision(cod, 1, Semilla.Tabla("CodProducto", {1}), Semilla.Tabla("CUOTA"), 1, 1, "0010020000006", 1, "1", "1", "15/03/2024", 1, "PEREZ, JUAN", "1.234,56", 1))

        Assert.Equal(1234.56D, N("SELECT PROMEDIOCOMISION FROM VENTAS WHERE CODVENTA = " & cod))
    End Sub

    <Fact>
    Public Sub ModificarComisionCambiaLaComisionDeCadaProducto()
        Dim cod As Long = Semilla.Venta()

        Assert.True(New SentVentas2.Ventas().ModificarComision(cod, 1, 1, 1, 1, 1, 1, "0010020000006", Semilla.Fecha, "1", "1", "0", "22000", "2000", "0", "0", 1, 0, "0",
            Semilla.Tabla("Codproducto,COMISION", {1, "3,50"}, {2, "1.004,25"}), Semilla.Tabla("CUOTA"), "0", "002", 0, "", "002", 1, "0", "0", 0, 0, 1, 0, 1, "0", "001"))

        ' Ordered by CODPRODUCTO, so row 0 is product 1 with "3,50" and row 1 is product 2 with
        ' "1.004,25".
        Dim t As DataTable = BaseDatos.Tabla("SELECT PORCENCOMI FROM VENTASDETALLE WHERE CODVENTA = " & cod & " ORDER BY CODPRODUCTO")
        Assert.Equal(3.5D, CDec(t.Rows(0)(0)))
        Assert.Equal(1004.25D, CDec(t.Rows(1)(0)))
        Assert.Equal(1D, N("SELECT COUNT(*) FROM AUDITORIAMOVIMIENTO WHERE MODIFICACION = 1"))
    End Sub

End Class
