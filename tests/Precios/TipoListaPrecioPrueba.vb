' The tests of this project share one database: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Row-to-string helpers used by every test class in this assembly, so an expected value can be
''' written as one string or array.
''' </summary>
Friend Module Leer

    ''' <summary>The named fields of a row joined with "|" (NULL as "").</summary>
    Function Campos(ByVal fila As DataRow, ByVal ParamArray nombres() As String) As String
        Return String.Join("|", nombres.Select(Function(n) Convert.ToString(fila(n))))
    End Function

    ''' <summary>The first column of every row.</summary>
    Function Columna(ByVal dt As DataTable) As Decimal()
        ' CDec fails on a NULL first column, so this suits only non-null codes and amounts.
        Return dt.Rows.Cast(Of DataRow).Select(Function(f) CDec(f(0))).ToArray()
    End Function

    ''' <summary>"first:second" of every row sql gives back, joined with spaces.</summary>
    Function Pares(ByVal sql As String) As String
        Return String.Join(" ", BaseDatos.Tabla(sql).Rows.Cast(Of DataRow).Select(Function(f) f(0) & ":" & f(1)))
    End Function

    ''' <summary>The audit rows of a table as "CODIGO|DESCRIPCION|ALTA|MODIFICACION|BAJA|CODUSUARIO|CODEMPRESA".</summary>
    Function Auditado(ByVal tabla As String) As String()
        ' The table name here is the label the code under test writes into TABLA, such as
        ' "Precios" for PRECIO rows, not the physical table.
        Return BaseDatos.Tabla("SELECT * FROM AUDITORIATABLA WHERE TABLA = '" & tabla & "'").Rows.Cast(Of DataRow) _
            .Select(Function(f) Campos(f, "CODIGO", "DESCRIPCION", "ALTA", "MODIFICACION", "BAJA", "CODUSUARIO", "CODEMPRESA")).ToArray()
    End Function

End Module

''' <summary>
''' Checks SentTipoListaPrecio.TipoListaPrecio, which stores price-list types. Each test empties
''' TIPOLISTA, MONEDA and the audit table, then checks how currency, base list, rounding and
''' percentage are stored and how each write is audited.
''' </summary>
Public Class TipoListaPrecioPrueba

    Private ReadOnly tipo As New SentTipoListaPrecio.TipoListaPrecio

    Sub New()
        BaseDatos.Iniciar()
        BaseDatos.Vaciar("TIPOLISTA", "MONEDA", "AUDITORIATABLA")
    End Sub

    Private Shared Sub Lista(ByVal codigo As Integer, ByVal empresa As Integer)
        ' Seeds a list with no currency and no base, at 0 % with no rounding.
        BaseDatos.Ejecutar("INSERT INTO TIPOLISTA(CODLISTA, NUMLISTA, DESLISTA, PORCENTAJE, REDONDEO, CODEMPRESA) VALUES(@P0, @P1, @P2, 0, 0, @P3)", codigo, "L" & codigo, "Lista " & codigo, empresa)
    End Sub

    <Fact>
    Public Sub InsertarDosListasLeerlasYEliminarUna()
        BaseDatos.Ejecutar("INSERT INTO MONEDA(CODMONEDA, NUMMONEDA, DESMONEDA) VALUES(3, 'USD', 'Dolares')")
        ' After the audit label, the arguments run currency, base list, rounding text and
        ' percentage text; a 0 for currency or base means none.
        Assert.True(tipo.Insertar("L1", "Costo", "Tipo de Lista", 0, 0, "0", "0", 7, 1))
        Assert.True(tipo.Insertar("L2", "Venta", "Tipo de Lista", 3, 1, "0", "10", 7, 1))
        ' The table starts empty, so the two inserts get codes 1 and 2.
        Assert.Equal({1D, 2D}, Columna(tipo.DsRecorrerCodigo(1)))
        ' The read joins MONEDA for the currency names and TIPOLISTA again for the base list,
        ' which it exposes as NUMLISTA1 and DESLISTA1.
        Assert.Equal("L2|Venta|3|USD|Dolares|1|L1|Costo", Campos(tipo.DsRecorrerDescripcion(2).Rows(0), "NUMLISTA", "DESLISTA", "CODMONEDA", "NUMMONEDA", "DESMONEDA", "CODLISTABASE", "NUMLISTA1", "DESLISTA1"))
        Assert.True(tipo.Eliminar(1, "L1", "Costo", "Tipo de Lista", 7, 1))
        Assert.Equal({2D}, Columna(tipo.DsRecorrerCodigo(1)))
    End Sub

    <Fact>
    Public Sub InsertarSinMonedaNiBaseGuardaNullConMaximoMas1()
        Lista(41, 2)
        ' The new code is 42, one above the highest existing code 41, even though that row belongs
        ' to company 2.
        Assert.True(tipo.Insertar("L42", "Contado", "Tipo de Lista", 0, 0, "1", "10", 7, 1))
        Dim fila As DataRow = BaseDatos.Tabla("SELECT * FROM TIPOLISTA WHERE CODLISTA = 42").Rows(0)
        Assert.Equal("L42|Contado|||1|7|1", Campos(fila, "NUMLISTA", "DESLISTA", "CODMONEDA", "CODLISTABASE", "REDONDEO", "CODUSUARIO", "CODEMPRESA"))
        Assert.Equal(10D, CDec(fila("PORCENTAJE")))
        Assert.Equal({"L42|Contado|1|0|0|7|1"}, Auditado("Tipo de Lista"))
        ' The read shows the missing currency as 0 but leaves its names and every base field
        ' empty.
        Assert.Equal("L42|Contado|0|||||", Campos(tipo.DsRecorrerDescripcion(42).Rows(0), "NUMLISTA", "DESLISTA", "CODMONEDA", "NUMMONEDA", "DESMONEDA", "CODLISTABASE", "NUMLISTA1", "DESLISTA1"))
    End Sub

    <Fact>
    Public Sub ModificarCambiaMonedaYBaseYLoAudita()
        Lista(1, 1)
        Lista(2, 1)
        ' Currency 3 is stored even though no MONEDA row exists for it in this test.
        Assert.True(tipo.Modificar(2, "L2", "Mayorista", "Tipo de Lista", 3, 1, "1", "15", 7, 1))
        Dim fila As DataRow = BaseDatos.Tabla("SELECT * FROM TIPOLISTA WHERE CODLISTA = 2").Rows(0)
        Assert.Equal("L2|Mayorista|3|1|1|7", Campos(fila, "NUMLISTA", "DESLISTA", "CODMONEDA", "CODLISTABASE", "REDONDEO", "CODUSUARIO"))
        Assert.Equal(15D, CDec(fila("PORCENTAJE")))
        Assert.Equal({"L2|Mayorista|0|1|0|7|1"}, Auditado("Tipo de Lista"))
        ' Passing 0 for both currency and base clears them back to NULL.
        Assert.True(tipo.Modificar(2, "L2", "Mayorista", "Tipo de Lista", 0, 0, "0", "0", 7, 1))
        Assert.Equal("|", Campos(BaseDatos.Tabla("SELECT CODMONEDA, CODLISTABASE FROM TIPOLISTA WHERE CODLISTA = 2").Rows(0), "CODMONEDA", "CODLISTABASE"))
    End Sub

    <Fact>
    Public Sub EliminarBorraSoloEsaListaYLoAudita()
        Lista(1, 1)
        Lista(2, 1)
        Assert.True(tipo.Eliminar(2, "L2", "Lista 2", "Tipo de Lista", 7, 1))
        Assert.Equal({1D}, Columna(BaseDatos.Tabla("SELECT CODLISTA FROM TIPOLISTA")))
        Assert.Equal({"L2|Lista 2|0|0|1|7|1"}, Auditado("Tipo de Lista"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigoDaLasListasDeLaEmpresa()
        Lista(1, 1)
        Lista(2, 2)
        Lista(3, 1)
        Assert.Equal({1D, 3D}, Columna(tipo.DsRecorrerCodigo(1)))
    End Sub

    <Fact>
    Public Sub InsertarConUnErrorDelServidorDaFalseYNoGuardaNada()
        ' "abc" is no number: the server refuses the INSERT, the call rolls back and gives False.
        Assert.False(tipo.Insertar("L1", "Costo", "Tipo de Lista", 0, 0, "0", "abc", 7, 1))
        Assert.Equal(0, BaseDatos.Tabla("SELECT * FROM TIPOLISTA").Rows.Count)
        Assert.Empty(Auditado("Tipo de Lista"))
    End Sub

End Class
