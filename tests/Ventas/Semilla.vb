' The tests share one database: they run one at a time, and each seeds the rows it reads.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Seed rows of the sales tests and one sale made as the sales screen makes it.</summary>
Friend NotInheritable Class Semilla

    ''' <summary>
    ''' Shared sale date that Venta passes to Ventas.Insertar. Because it is ReadOnly, every test
    ''' sells on the same day.
    ''' </summary>
    Public Shared ReadOnly Fecha As New Date(2024, 3, 15)

    ''' <summary>Empties the table and inserts one row for each VALUES list given.</summary>
    Public Shared Sub Filas(ByVal tabla As String, ByVal ParamArray valores() As String)
        ' Builds one batch: a DELETE FROM the name before the first "(", then one INSERT per
        ' VALUES list. A call therefore replaces all of a table's rows, and a call with no values
        ' just empties the table. For "MONEDA(CODMONEDA,...)" the delete targets MONEDA.
        BaseDatos.Ejecutar("DELETE FROM " & tabla.Split("("c)(0) & " " & String.Join(" ", valores.Select(Function(v) "INSERT INTO " & tabla & " VALUES(" & v & ")")))
    End Sub

    ''' <summary>A DataTable with the columns named, each typed as its value in the first row.</summary>
    Public Shared Function Tabla(ByVal columnas As String, ByVal ParamArray filas()() As Object) As DataTable
        Dim dt As New DataTable
        Dim nombres() As String = columnas.Split(","c)
        For i As Integer = 0 To nombres.Length - 1
            ' Each column takes the type of its value in the first row (Integer, String or Date as
            ' written), or String when there are no rows, as in the cash sale's empty instalment
            ' table.
            dt.Columns.Add(nombres(i), If(filas.Length > 0, filas(0)(i).GetType(), GetType(String)))
        Next
        For Each f As Object() In filas
            dt.Rows.Add(f)
        Next
        Return dt
    End Function

    ''' <summary>Branch 1 ("001") with terminal "002" whose next number (5) is already used by another sale, two products, prices, client, budget 7.</summary>
    Public Shared Sub Sembrar()
        ' Vaciar clears the tables a sale writes to. The catalogue tables below are each replaced
        ' by their own Filas call.
        BaseDatos.Vaciar("VENTASDETALLE", "FACTURACOBRAR", "CAJAINGRESOS", "CAJAFACTURASCOBRADAS", "CAJAFORMACOBRO", "CAJACHEQUESRECIBIDOS", "CAJATARJETAS", "CAJANOTACREDITO", "VENTASPRESUPUESTO", "AUTORIZACIONDESCUENTO", "AUDITORIAMOVIMIENTO")
        Filas("SUCURSAL(CODSUCURSAL,NUMSUCURSAL,DESSUCURSAL,CODEMPRESA)", "1,'001','CENTRAL',1", "2,'002','SUR',1")
        Filas("TIPOCOMPROBANTE(CODCOMPROBANTE,NUMTIPOCOMPRO,DESCOMPROBANTE,NCREDITO,CODEMPRESA)", "1,'FAC','FACTURA',0,1", "2,'NC','NOTA DE CREDITO',1,1", "3,'PRE','PRESUPUESTO',0,1")
        Filas("DETPC(CODEMPRESA,CODSUCURSAL,IP,CODCOMPROBANTE,NROTIMBRADO,ULTIMO)", "1,1,'002',1,'12345678',4")
        ' The sale already holding that number belongs to company 2 (CODEMPRESA 2), with the same
        ' branch, voucher type and stamp as the DETPC row above.
        Filas("VENTAS(CODVENTA,CODEMPRESA,CODSUCURSAL,CODCOMPROBANTE,NUMVENTA,NROTIMBRADO)", "10,2,1,1,'0010020000005','12345678'")
        Filas("MONEDA(CODMONEDA,NUMMONEDA,DESMONEDA,DECIMALES,CODEMPRESA)", "1,'GS','GUARANIES',0,1")
        Filas("CLIENTES(CODCLIENTE,NUMCLIENTE,APELLIDO,NOMBRE,CLIENTEEXENTO,CODZONA,CODEMPRESA)", "1,'C1','PEREZ','JUAN',0,1,1")
        Filas("VENDEDOR(CODVENDEDOR,NUMVENDEDOR,DESVENDEDOR)", "1,'V1','ANA'", "2,'V2','LUIS'")
        Filas("USUARIO(CODUSUARIO,DESUSUARIO,CODEMPRESA)", "1,'ADMIN',1")
        Filas("TIPOLISTA(CODLISTA,NUMLISTA,DESLISTA,CODMONEDA,CODEMPRESA)", "1,'L1','MINORISTA',1,1")
        Filas("IVA(CODIVA,NUMIVA,DESIVA,PORCENTAJEIVA,COHEFICIENTE,CODEMPRESA)", "1,'10','IVA 10%',10,11,1")
        Filas("DESCUENTOPRODUCTO(CODDESCUENTO,NUMDESCUENTO,PORCENTAJEDESCUENTO,CODEMPRESA)", "1,'D5',5,1")
        Filas("FAMILIA(CODFAMILIA,NUMFAMILIA,DESFAMILIA,CODEMPRESA)", "1,'F1','ALMACEN',1")
        Filas("PRODUCTOS(CODPRODUCTO,CODIGOBARRA,DESPRODUCTO,CODEMPRESA,CODIVA,CODMONEDA,CODDESCUENTO,CODFAMILIA,COSTOANTERIOR,ULTIMOCOSTO,COSTOPP)", "1,'781','ARROZ',1,1,1,1,1,3000,4000,3500", "2,'782','AZUCAR',1,1,1,1,1,2000,2500,2200")
        Filas("PRODUCTOSUCURSAL(CODPRODUCTO,CODSUCURSAL,CANTIDAD,UBICACION)", "1,1,10,'A1'", "1,2,4,'B1'", "2,2,0,'B2'")
        Filas("PRECIOPRIORIDAD(CODPRIORIDAD,NUMPRIORIDAD,DESPRIORIDAD,ORDEN,CODEMPRESA)", "1,'P1','CONTADO',1,1", "2,'P2','CREDITO',2,1")
        ' Product 1 has two prices in branch 1 (5000 at priority 2 and 4800 at priority 1) and
        ' 6000 in branch 2. Product 2 has no price.
        Filas("PRECIO(CODPRODUCTO,CODSUCURSAL,CODLISTA,CODTIPOCLIENTE,CODMONEDA,CODEMPRESA,PRECIOVENTA,CODPRIORIDAD)", "1,1,1,1,1,1,5000,2", "1,1,1,1,1,1,4800,1", "1,2,1,1,1,1,6000,1")
        Filas("TIPOFORMACOBRO(CODFORCOBRO,NUMFORCOBRO,DESFORCOBRO)", "1,'EFE','EFECTIVO'", "2,'CHE','CHEQUE'", "3,'TAR','TARJETA'", "4,'NCR','NOTA DE CREDITO'")
        Filas("BANCO(CODBANCO,NUMBANCO,DESBANCO)", "1,'B1','BANCO UNO'")
        Filas("TIPOTARJETA(CODTARJETA,NUMTIPOTARJE,DESTARJETA)", "1,'VI','VISA'")
        Filas("ESTADOCHEQUE(CODESTADO,NUMESTADO,CODEMPRESA)", "1,'0',1")
        Filas("PRESUPUESTOVENTAS(CODPRESUPUESTO,CODCOMPROBANTE,NUMPRESUPUESTO,CODCLIENTE,CODMONEDA,COTIZACION1)", "7,3,'P-7',1,1,1")
        Filas("PRESUPUESTOVENTASDETALLE(CODPRESUPUESTO,LINEANUMERO,CODPRODUCTO,CANTIDAD,PRECIOVENTABRUTO,PRECIOVENTANETO,PRECIOVENTALISTA,COSTOULTIMO,IVA,DESCUENTO,PORCENCOMI)", "7,1,2,3,4000,4000,4000,2500,10,0,0", "7,0,1,2,5000,5000,5000,4000,10,0,0")
        Filas("AUTORIZACION(IP,USUDESCUENTO,USUAUT,TOTALDESCUENTO)", "'002',5,6,1000")
        Filas("VENTASCONFIG(CODCONFIG,CODEMPRESA,VENCIMIENTOFACTURA,PORCIENTODESCUENTO,STOCKNEGATIVO)", "1,1,30,10,1")
    End Sub

    ''' <summary>Seeds, then sells 2 x ARROZ at 5.000 and 3 x AZUCAR at 4.000 (22.000) with budget 7. A cash sale ("0") is paid
    ''' 10.000 cash, 5.000 cheque, 4.000 card and 3.000 credit note; a credit sale ("1") has two instalments of 11.000.</summary>
    Public Shared Function Venta(Optional ByVal modalidad As String = "0", Optional ByVal gravada As String = "22000") As Long
        Sembrar()
        ' Amounts are text with dot thousands and comma decimals. The lines give 2 × 5.000 + 3 ×
        ' 4.000 = 22.000, the default gravada argument.
        Dim detalles As DataTable = Tabla("CodProducto,CodMonedaProducto,Cantidad,PrecioVentaBruto,PrecioVentaNeto,PrecioVentaLista,CostoPromedio,UltimoCosto,PorIva,PorDesc,COMISION",
            {1, 1, "2,00", "5.000,00", "5.000,00", "5.000,00", "3.500,00", "4.000,00", "10,00", "0,00", "1,50"},
            {2, 1, "3,00", "4.000,00", "4.000,00", "4.000,00", "2.200,00", "2.500,00", "10,00", "0,00", "2,00"})
        ' Only modality "1" gets instalments: two of 11.000 that add up to the 22.000 total. Any
        ' other value sends an empty table.
        Dim cuotas As DataTable = If(modalidad = "1", Tabla("CUOTA,VENCIMIENTO,Importe", {1, #4/15/2024#, "11.000,00"}, {2, #5/15/2024#, "11.000,00"}), Tabla("CUOTA,VENCIMIENTO,Importe"))
        Dim formas As DataTable = Tabla("LINEA,CODFORCOBRO,CODMONEDA,cotizacion1,cotizacion2,importeformacobro",
            {1, 1, 1, "1,00", "1,00", "10.000,00"}, {2, 2, 1, "1,00", "1,00", "5.000,00"}, {3, 3, 1, "1,00", "1,00", "4.000,00"}, {4, 4, 1, "1,00", "1,00", "3.000,00"})
        formas.PrimaryKey = {formas.Columns(0)}
        ' One cheque on bank 1 with state code 1, which is NUMESTADO '0' in the seed, drawn in the
        ' client's name.
        Dim cheques As DataTable = Tabla("linea,CODBANCO,NUMERO,CODESTADO,VENCIMIENTO,LIBRADOR", {2, 1, "445566", 1, #4/30/2024#, "PEREZ JUAN"})
        Return New SentVentas2.Ventas().Insertar(1, 1, 1, 1, "001", 1, 1, "", "", Fecha, "1", "1", "0", gravada, "2000", "0", "0", 1, 0, "0", detalles, cuotas, modalidad, "ASUNCION", "002", 1, "0,00",
            formas, cheques, Tabla("linea,CODTARJETA,NUMERO", {3, 1, "4111"}), Tabla("linea,NUMERO", {4, "NC-0009"}), Tabla("CODPRESUPUESTOVENTA", {7}), 1, 1, "12345678")
    End Function

End Class
