' Example: creates two price list types and a price, then prints what the parts give back.

Module Programa

    Const Empresa As Long = 1, Usuario As Long = 1

    Sub Main()
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PY")

        ' Master data that other screens of the application keep: a currency, a branch, a product and a price priority.
        Using cn As SqlConnection = New BD.ABD().Abrir(), cmd As New SqlCommand(
            "INSERT INTO MONEDA(CODMONEDA, NUMMONEDA, DESMONEDA, DECIMALES, CODEMPRESA) VALUES(1, 'GS', 'GUARANIES', 0, @EMPRESA) " &
            "INSERT INTO SUCURSAL(CODSUCURSAL, NUMSUCURSAL, DESSUCURSAL, CODEMPRESA) VALUES(1, '001', 'CASA CENTRAL', @EMPRESA) " &
            "INSERT INTO PRODUCTOS(CODPRODUCTO, CODIGOBARRA, DESPRODUCTO, CODEMPRESA, PRODUCTOACTIVO) VALUES(1, '7840001', 'YERBA MATE 1 KG', @EMPRESA, 1) " &
            "INSERT INTO PRECIOPRIORIDAD(CODPRIORIDAD, NUMPRIORIDAD, DESPRIORIDAD, ORDEN, CODEMPRESA) VALUES(1, '1', 'NORMAL', 1, @EMPRESA)", cn)
            cmd.Parameters.AddWithValue("@EMPRESA", Empresa)
            cmd.ExecuteNonQuery()
        End Using

        ' Two price list types: MINORISTA, and MAYORISTA based on it with +10 %.
        Dim listas As New SentTipoListaPrecio.TipoListaPrecio
        listas.Insertar("1", "MINORISTA", "Tipo de Lista de Precio", 1, 0, "0", "0", Usuario, Empresa)
        listas.Insertar("2", "MAYORISTA", "Tipo de Lista de Precio", 1, 1, "0", "10", Usuario, Empresa)
        Dim lista As DataRow = listas.DsRecorrerDescripcion(2).Rows(0)
        Console.WriteLine("Lista {0} {1}: moneda {2}, base {3} {4}, {5} %", lista("NUMLISTA"), lista("DESLISTA"), lista("DESMONEDA"), lista("NUMLISTA1"), lista("DESLISTA1"), lista("PORCENTAJE"))

        ' A price of 15.000,50 in MINORISTA: MAYORISTA's price follows.
        Dim precios As New SentMantenimientoPrecio.sentMantenimientoPrecio
        precios.Insertar(1, 1, 1, 1, 1, "15.000,50", "0", "0", "0", Usuario, Empresa, 0)
        For Each precio As DataRow In precios.CargarPrecio(1, 0, Empresa).Rows
            Console.WriteLine("Precio de {0} en {1} ({2}): {3:N2}", precio("DESPRODUCTO"), precio("DESLISTA"), precio("DESSUCURSAL"), precio("PRECIOVENTANETO"))
        Next

        ' The price list types report, as the report screen calls it.
        Dim informes As New TalnoTec.Informes(Empresa, "COMERCIAL EJEMPLO S.A.", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Informes.xml"))
        Dim informe As DataSet = informes.InfTIpoListaPrecio(1, "LISTAS DE PRECIOS")
        Console.WriteLine("Informe de {0}: {1}", informe.Tables("Cabecera").Rows(0)("Campo1"), informe.Tables("Cabecera").Rows(0)("Campo2"))
        For Each linea As DataRow In informe.Tables("Detalle").Rows
            Console.WriteLine("  {0} {1,-10} {2,-10} {3,-10} {4}", linea("Campo1"), linea("Campo2"), linea("Campo4"), linea("Campo5"), linea("Numero1"))
        Next
    End Sub

End Module
