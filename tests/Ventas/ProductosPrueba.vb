''' <summary>
''' Checks the product lookups of SentVentas2.Ventas. Each test reads the rows that Semilla.Sembrar
''' writes before it runs: two products, prices per branch and priority, stock per branch and a
''' sales configuration.
''' </summary>
Public Class ProductosPrueba

    Private ReadOnly ventas As New SentVentas2.Ventas

    Public Sub New()
        BaseDatos.Iniciar()
        Semilla.Sembrar()
    End Sub

    <Fact>
    Public Sub ProductoDatosDaDescripcionCostosDescuentoEIva()
        Dim r As DataRow = ventas.ProductoDatos(1).Rows(0)

        Assert.Equal("ARROZ", r("DESPRODUCTO"))
        ' Discount 5 comes from the D5 discount row, the two costs from the product row, and 10
        ' and 11 from the product's IVA rate.
        Assert.Equal({5D, 4000D, 3500D, 10D, 11D}, {"PORCENTAJEDESCUENTO", "ULTIMOCOSTO", "COSTOPP", "PORCENTAJEIVA", "COHEFICIENTE"}.Select(Function(c) CDec(r(c))).ToArray())
    End Sub

    <Fact>
    Public Sub OrdenPrioridadDaLaDeOrden1()
        Dim t As DataTable = ventas.OrdenPrioridad("CODPRIORIDAD", "NUMPRIORIDAD", "DESPRIORIDAD", "PRECIOPRIORIDAD", 1)

        Assert.Equal(1, t.Rows.Count)
        Assert.Equal("CONTADO", t.Rows(0)("DESPRIORIDAD"))
    End Sub

    <Fact>
    Public Sub ProductoPrecioDaLosPreciosDeLaSucursalODeTodas()
        ' Branch 1 has 4800 at priority 1 and 5000 at priority 2. Passing 0 as the branch adds
        ' branch 2's 6000. Sorting keeps the check independent of row order.
        Dim t As DataTable = ventas.ProductoPrecio(1, 1, 1)
        Assert.Equal({4800D, 5000D}, t.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("PRECIOVENTA"))).OrderBy(Function(p) p).ToArray())
        Assert.Equal(1D, CDec(t.Rows(0)("CODLISTA")))

        t = ventas.ProductoPrecio(1, 1, 0)
        Assert.Equal({4800D, 5000D, 6000D}, t.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("PRECIOVENTA"))).OrderBy(Function(p) p).ToArray())
    End Sub

    <Fact>
    Public Sub ProductoSucursalDaLaExistenciaOCero()
        Assert.Equal(10D, ventas.ProductoSucursal(1, 1))
        ' Product 2 has no PRODUCTOSUCURSAL row in branch 1, and the method gives 0 in that case.
        Assert.Equal(0D, ventas.ProductoSucursal(2, 1))
    End Sub

    <Fact>
    Public Sub ExistenciaTotalProductoDaLasSucursalesConExistencia()
        Dim t As DataTable = ventas.Existencia_total_Producto(1, 1).Tables(0)
        Assert.Equal({"001 10 A1", "002 4 B1"}, t.Rows.Cast(Of DataRow).Select(Function(r) r("NUMSUCURSAL") & " " & CDec(r("CANTIDAD")).ToString("0") & " " & r("UBICACION")).OrderBy(Function(s) s).ToArray())

        ' Product 2's only stock row holds 0 and no row comes back, so branches with nothing in
        ' stock are left out.
        Assert.Equal(0, ventas.Existencia_total_Producto(2, 1).Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub ProductosDatosDaElPrecioDeLaPrioridadDeOrden1()
        Dim r As DataRow = ventas.Productos_Datos(1, 1, 1, 1, 1).Tables(0).Rows(0)

        ' Of branch 1's two prices, the one whose priority has ORDEN 1 (4800) is chosen over 5000.
        Assert.Equal(4800D, CDec(r("PRECIOVENTA")))
        Assert.Equal({"ARROZ", "ALMACEN", "IVA 10%", "GUARANIES", "D5", "L1"}, {r("DESPRODUCTO"), r("DESFAMILIA"), r("DESIVA"), r("DESMONEDA"), r("NUMDESCUENTO"), r("NUMLISTA")})
        Assert.Equal(11D, CDec(r("COHEFICIENTEIVA")))
    End Sub

    <Fact>
    Public Sub ProductoPrecioDaLosPreciosDeLaEmpresa()
        Dim t As DataTable = ventas.Producto_Precio(1, 1, 1).Tables(0)

        Assert.Equal({4800D, 5000D, 6000D}, t.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("PRECIOVENTA"))).OrderBy(Function(p) p).ToArray())
    End Sub

    <Fact>
    Public Sub BuscarConfiguracionDaLaConfiguracionDeLaEmpresa()
        Using dr As SqlDataReader = ventas.BuscarConfiguracion(1)
            Assert.True(dr.Read())
            ' CONTROLLIMITE and MODIFICAPRECIO are not seeded, yet CDec must read them as 0, so
            ' they cannot come back NULL.
            Assert.Equal({30D, 10D, 0D, 0D, 1D}, {"VENCIMIENTOFACTURA", "PORCIENTODESCUENTO", "CONTROLLIMITE", "MODIFICAPRECIO", "STOCKNEGATIVO"}.Select(Function(c) CDec(dr(c))).ToArray())
        End Using
    End Sub

End Class
