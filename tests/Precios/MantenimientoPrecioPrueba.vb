''' <summary>
''' Drives SentMantenimientoPrecio.sentMantenimientoPrecio against the shared database. The
''' constructor rebuilds a small catalogue before every test, Precio writes PRECIO rows directly,
''' and each test calls one method and reads the table back. The main rule checked is that writing a
''' price on a base list also writes every list derived from it, level by level. Each derived price
''' is the parent's price times (1 + PORCENTAJE / 100) and is stamped with its parent list and the
''' price's currency. The lookup methods are checked for company, list and active-product filters.
''' </summary>
Public Class MantenimientoPrecioPrueba

    Private ReadOnly mant As New SentMantenimientoPrecio.sentMantenimientoPrecio

    ' Product 1 (7840001 Arroz) of company 1; list 1 "Base", list 2 on list 1 at +10 %, list 3 on list 2 at +5 %.
    Sub New()
        BaseDatos.Iniciar()
        BaseDatos.Vaciar("PRECIO", "PRODUCTOS", "TIPOLISTA", "SUCURSAL", "MONEDA", "PRECIOPRIORIDAD", "IVA", "AUDITORIATABLA")
        BaseDatos.Ejecutar("INSERT INTO PRODUCTOS(CODPRODUCTO, CODIGOBARRA, DESPRODUCTO, CODEMPRESA, CODIVA, PRODUCTOACTIVO) VALUES(1, '7840001', 'Arroz', 1, 1, 1)")
        BaseDatos.Ejecutar("INSERT INTO SUCURSAL(CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES(1, 'S1', 'Central', 1)")
        BaseDatos.Ejecutar("INSERT INTO MONEDA(CODMONEDA, NUMMONEDA, DESMONEDA, DECIMALES) VALUES(1, 'GS', 'Guaranies', 0)")
        BaseDatos.Ejecutar("INSERT INTO PRECIOPRIORIDAD(CODPRIORIDAD, NUMPRIORIDAD, DESPRIORIDAD, ORDEN, CODEMPRESA) VALUES(1, 'P1', 'Normal', 1, 1)")
        BaseDatos.Ejecutar("INSERT INTO IVA(CODIVA, NUMIVA, DESIVA, COHEFICIENTE, CODEMPRESA) VALUES(1, 'I10', 'IVA 10', 11, 1)")
        Dim listas As String = "INSERT INTO TIPOLISTA(CODLISTA, NUMLISTA, DESLISTA, CODMONEDA, CODLISTABASE, PORCENTAJE, REDONDEO, CODEMPRESA) VALUES"
        BaseDatos.Ejecutar(listas & "(1, 'L1', 'Base', 1, NULL, 0, 0, 1)")
        BaseDatos.Ejecutar(listas & "(2, 'L2', 'Mayorista', 1, 1, 10, 0, 1)")
        BaseDatos.Ejecutar(listas & "(3, 'L3', 'Minorista', 1, 2, 5, 0, 1)")
    End Sub

    Private Shared Sub Precio(ByVal producto As Integer, ByVal lista As Integer, ByVal valor As Decimal, Optional ByVal sucursal As Integer = 1)
        BaseDatos.Ejecutar("INSERT INTO PRECIO(CODPRODUCTO, CODSUCURSAL, CODLISTA, CODMONEDA, CODEMPRESA, PRECIOVENTA, CODPRIORIDAD, CODLISTABASE, PORCENTAJE) VALUES(@P0, @P3, @P1, 1, 1, @P2, 1, 1, 10)", producto, lista, valor, sucursal)
    End Sub

    Private Shared Function Precios() As Decimal()
        Return Columna(BaseDatos.Tabla("SELECT PRECIOVENTA FROM PRECIO ORDER BY CODPRODUCTO, CODLISTA"))
    End Function

    <Fact>
    Public Sub InsertarYModificarRecalculanDosNivelesDeListasDependientes()
        Precio(1, 3, 50D)
        ' "1.234,56" is read with dot thousands and comma decimals as 1234.56. List 2 becomes
        ' 1234.56 × 1.10 = 1358.016 and list 3 becomes 1358.016 × 1.05 = 1425.9168. The new list 3
        ' value replaces the 50 seeded there rather than adding a row.
        Assert.True(mant.Insertar(1, 1, 1, 1, 1, "1.234,56", "0", "0", "0", 7, 1, 1))
        Assert.Equal({1234.56D, 1358.016D, 1425.9168D}, Precios())
        ' Each pair is CODLISTABASE then ESTADO. List 1 has no base and state 1. Lists 2 and 3
        ' point at lists 1 and 2 and are both in state 0.
        Assert.Equal("|1|1|0|2|0", String.Join("|", BaseDatos.Tabla("SELECT CODLISTABASE, ESTADO FROM PRECIO ORDER BY CODLISTA").Rows.Cast(Of DataRow).Select(Function(f) Campos(f, "CODLISTABASE", "ESTADO"))))
        ' The derived row takes its own list's percentage, 5, overwriting the 10 that Precio
        ' wrote.
        Assert.Equal(5D, CDec(BaseDatos.Valor("SELECT PORCENTAJE FROM PRECIO WHERE CODLISTA = 3")))
        Assert.True(mant.Modificar(1, 1, 1, 1, 1, "100", "0", "0", "0", 7, 1, 1))
        ' Modificar recomputes the same chain from the new base: 100, then 100 × 1.10 = 110, then
        ' 110 × 1.05 = 115.5.
        Assert.Equal({100D, 110D, 115.5D}, Precios())
        Assert.Equal({"Producto: 7840001|Lista: Base Precio:1234.56 Actualiza todas las Listas Bases que correpondan|1|0|0|7|1",
                      "Producto: 7840001|Lista: Base Precio:100 Modifica todas las Listas Bases que correpondan|0|1|0|7|1"}, Auditado("Precios"))
    End Sub

    <Fact>
    Public Sub LasListasDependientesSeGuardanEnLaMonedaDelPrecio()
        ' List 2 loses its own currency, yet both the modify path and the insert path are expected
        ' to store currency 1, the currency of the price being written.
        BaseDatos.Ejecutar("UPDATE TIPOLISTA SET CODMONEDA = NULL WHERE CODLISTA = 2")
        Precio(1, 1, 50D)
        Assert.True(mant.Modificar(1, 1, 1, 1, 1, "100", "0", "0", "0", 7, 1, 1))
        Assert.Equal("1:1 2:1 3:1", Pares("SELECT CODLISTA, CODMONEDA FROM PRECIO ORDER BY CODLISTA"))
        BaseDatos.Vaciar("PRECIO")
        Assert.True(mant.Insertar(1, 1, 1, 1, 1, "100", "0", "0", "0", 7, 1, 1))
        Assert.Equal("1:1 2:1 3:1", Pares("SELECT CODLISTA, CODMONEDA FROM PRECIO ORDER BY CODLISTA"))
    End Sub

    <Fact>
    Public Sub InsertarMigracionGuardaSoloEsePrecio()
        ' The migration path takes the plain "1234.56" text and writes only the base row, with no
        ' derived lists, no base reference and a single audit row.
        Assert.True(mant.InsertarMigracion(1, 1, 1, 1, 1, "1234.56", "0", "0", "0", 7, 1, 1))
        Assert.Equal({1234.56D}, Precios())
        Assert.Equal(DBNull.Value, BaseDatos.Valor("SELECT CODLISTABASE FROM PRECIO"))
        Assert.Equal(1, Auditado("Precios").Length)
    End Sub

    <Fact>
    Public Sub EliminarBorraUnPrecio()
        Precio(1, 1, 100D)
        Precio(1, 2, 110D)
        ' Only the list 1 price is deleted; the list 2 price that derives from it stays.
        Assert.True(mant.Eliminar(1, 1, 1, 1, 1, "100", 7, 1))
        Assert.Equal({110D}, Precios())
        Assert.Equal({"Producto: 7840001|Lista: Base Precio: 100|0|0|1|7|1"}, Auditado("Precios"))
    End Sub

    <Fact>
    Public Sub EliminarTodoBorraLosPreciosDelProducto()
        Precio(1, 1, 100D)
        Precio(1, 2, 110D)
        Precio(2, 1, 30D)
        ' Only product 1's prices go, product 2's price stays, and one audit row covers the whole
        ' removal.
        Assert.True(mant.EliminarTodo(1, 7, 1))
        Assert.Equal({30D}, Precios())
        Assert.Equal({"Producto: 7840001|Todas las listas que tiene el producto|0|0|1|7|1"}, Auditado("Precios"))
    End Sub

    <Fact>
    Public Sub ExistePrecioPorProductoYEmpresa()
        Precio(1, 2, 110D)
        ' The result is true only for a price of that product in that company, and the product
        ' code is passed as text.
        Assert.True(mant.ExistePrecio("1", 1))
        Assert.False(mant.ExistePrecio("2", 1))
        Assert.False(mant.ExistePrecio("1", 2))
    End Sub

    <Fact>
    Public Sub ExisteDetallePrecioPorListaYSucursal()
        Precio(1, 2, 110D)
        ' Moving to list 3, or changing the second argument to 2, finds nothing.
        Assert.True(mant.ExisteDetallePrecio("1", 1, 1, 2, 1, 0))
        Assert.False(mant.ExisteDetallePrecio("1", 1, 1, 3, 1, 0))
        Assert.False(mant.ExisteDetallePrecio("1", 2, 1, 2, 1, 0))
    End Sub

    <Fact>
    Public Sub CargarPrecioTraeLosNombresDeSusTablas()
        Precio(1, 2, 110D)
        Precio(1, 3, 115D, 9)
        ' The list 3 price sits in branch 9, which has no SUCURSAL row, and the test expects only
        ' the branch 1 row back.
        Dim t As DataTable = mant.CargarPrecio(1, 0, 1)
        Assert.Equal(1, t.Rows.Count)
        ' NUMLISTA1 and DESLISTA1 name the base list, which is list 1 from Precio's CODLISTABASE.
        ' DECIMALES comes from the currency and COHEFICIENTE from the product's rate.
        Assert.Equal("2|L2|Mayorista|S1|Central|GS|Guaranies|P1|Normal|7840001|Arroz|0|L1|Base", Campos(t.Rows(0), "CODLISTA", "NUMLISTA", "DESLISTA", "NUMSUCURSAL", "DESSUCURSAL", "NUMMONEDA", "DESMONEDA", "NUMPRIORIDAD", "DESPRIORIDAD", "CODIGOBARRA", "DESPRODUCTO", "DECIMALES", "NUMLISTA1", "DESLISTA1"))
        Assert.Equal({110D, 11D, 10D}, {CDec(t.Rows(0)("PRECIOVENTANETO")), CDec(t.Rows(0)("COHEFICIENTE")), CDec(t.Rows(0)("PORCENTAJE"))})
    End Sub

    <Fact>
    Public Sub RetornaCodListaDependientesDaLasListasBasadasEnLaDada()
        ' List 4 is also based on list 1 but belongs to company 2, so the company filter has to
        ' drop it.
        BaseDatos.Ejecutar("INSERT INTO TIPOLISTA(CODLISTA, CODLISTABASE, CODEMPRESA) VALUES(4, 1, 2)")
        Dim t As DataTable = mant.RetornaCodListaDependientes(1, 1)
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal({2D, 10D, 1D, 0D}, {CDec(t.Rows(0)("CODLISTA")), CDec(t.Rows(0)("PORCENTAJE")), CDec(t.Rows(0)("CODMONEDA")), CDec(t.Rows(0)("REDONDEO"))})
        Assert.Equal(0, mant.RetornaCodListaDependientes(3, 1).Rows.Count)
    End Sub

    <Fact>
    Public Sub VerificaExistenciaDaElPrecioOCero()
        Precio(1, 2, 110.5D)
        Assert.Equal(110.5D, CDec(mant.VerificaExistencia(2, 1, 1, 1, 1)))
        ' With no row for list 3, the method yields 0 rather than nothing.
        Assert.Equal(0D, CDec(mant.VerificaExistencia(3, 1, 1, 1, 1)))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigoDaLosProductosActivos()
        ' Product 2 is inactive and product 3 belongs to company 2, so only product 1 qualifies.
        BaseDatos.Ejecutar("INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, PRODUCTOACTIVO) VALUES(2, 1, 0)")
        BaseDatos.Ejecutar("INSERT INTO PRODUCTOS(CODPRODUCTO, CODEMPRESA, PRODUCTOACTIVO) VALUES(3, 2, 1)")
        Assert.Equal({1D}, Columna(mant.DsRecorrerCodigo(1)))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionDaElProducto()
        Assert.Equal("1|7840001|Arroz", Campos(mant.DsRecorrerDescripcion(1, 1).Rows(0), "CODPRODUCTO", "CODIGOBARRA", "DESPRODUCTO"))
    End Sub

End Class
