''' <summary>
''' Tests SentIVA2.IVA against the shared database. xUnit builds a new instance for every test, so
''' the constructor empties IVA, PLANCUENTAS and AUDITORIATABLA before each one. Each test seeds
''' rates with Tasa, calls one IVA method and reads the rows back through the Leer helpers. The
''' tests expect one audit row per write, and they expect priority 1 to be exclusive within a
''' company.
''' </summary>
Public Class IVAPrueba

    Private ReadOnly iva As New SentIVA2.IVA

    Sub New()
        BaseDatos.Iniciar()
        BaseDatos.Vaciar("IVA", "PLANCUENTAS", "AUDITORIATABLA")
    End Sub

    Private Shared Sub Tasa(ByVal codigo As Integer, ByVal prioridad As Integer, ByVal empresa As Integer)
        BaseDatos.Ejecutar("INSERT INTO IVA(CODIVA, NUMIVA, DESIVA, PORCENTAJEIVA, COHEFICIENTE, PRIORIDAD, CODEMPRESA) VALUES(@P0, @P1, @P2, 10, 11, @P3, @P4)", codigo, "I" & codigo, "Tasa " & codigo, prioridad, empresa)
    End Sub

    ' "code:priority" of every rate, by code.
    Private Shared Function Prioridades() As String
        Return Pares("SELECT CODIVA, PRIORIDAD FROM IVA ORDER BY CODIVA")
    End Function

    <Fact>
    Public Sub InsertarConPrioridad1QuitaLaDeLasOtrasYCuentasVaciasSonNull()
        Tasa(1, 1, 1)
        Tasa(2, 1, 2)
        ' Company 1's rate 1 drops to priority 0 while company 2's rate 2 keeps 1. Both account
        ' texts, "" and "abc", end up NULL, which Campos shows as empty.
        Assert.True(iva.Insertar("I3", "IVA 10%", "10", "11", 1, "", "abc", 7, 1))
        Assert.Equal("1:0 2:1 3:1", Prioridades())
        Dim fila As DataRow = BaseDatos.Tabla("SELECT * FROM IVA WHERE CODIVA = 3").Rows(0)
        Assert.Equal("I3|IVA 10%|||7|1", Campos(fila, "NUMIVA", "DESIVA", "CUENTADEBE", "CUENTAHABER", "CODUSUARIO", "CODEMPRESA"))
        Assert.Equal({10D, 11D}, {CDec(fila("PORCENTAJEIVA")), CDec(fila("COHEFICIENTE"))})
        Assert.Equal({"I3|IVA 10%|1|0|0|7|1"}, Auditado("IVA"))
    End Sub

    <Fact>
    Public Sub ModificarConPrioridad1QuitaLaDeLasOtrasYGuardaLaCuentaNumerica()
        Tasa(1, 0, 1)
        Tasa(2, 1, 1)
        Tasa(3, 1, 2)
        ' Account "5" is stored as 5 and the non-numeric "x" as NULL. Rate 2 of company 1 loses
        ' its priority, but rate 3 of company 2 keeps it.
        Assert.True(iva.Modificar(1, "I1", "Exenta", "0", "0", 1, "5", "x", 7, 1))
        Assert.Equal("1:1 2:0 3:1", Prioridades())
        Assert.Equal("Exenta|1|5||7", Campos(BaseDatos.Tabla("SELECT * FROM IVA WHERE CODIVA = 1").Rows(0), "DESIVA", "PRIORIDAD", "CUENTADEBE", "CUENTAHABER", "CODUSUARIO"))
        Assert.Equal({"I1|Exenta|0|1|0|7|1"}, Auditado("IVA"))
        ' Saving with priority 0 leaves the other rates' priorities as they were.
        Assert.True(iva.Modificar(2, "I2", "Tasa 2", "10", "11", 0, "", "", 7, 1))
        Assert.Equal("1:1 2:0 3:1", Prioridades())
    End Sub

    <Fact>
    Public Sub EliminarBorraLaTasaYLoAudita()
        Tasa(1, 0, 1)
        Tasa(2, 0, 1)
        Assert.True(iva.Eliminar(1, "I1", "Tasa 1", 7, 1))
        Assert.Equal("2:0", Prioridades())
        Assert.Equal({"I1|Tasa 1|0|0|1|7|1"}, Auditado("IVA"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigoDaLasTasasDeLaEmpresa()
        Tasa(1, 0, 1)
        Tasa(2, 0, 2)
        Tasa(3, 0, 1)
        Assert.Equal({1D, 3D}, Columna(iva.DsRecorrerCodigo(1)))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionYVentaTraenLasCuentasDelPlan()
        BaseDatos.Ejecutar("INSERT INTO PLANCUENTAS(CODPLANCUENTA, NUMPLANCUENTA, DESPLANCUENTA, CODEMPRESA) VALUES(5, '2.1.05', 'IVA a pagar', 1)")
        Tasa(1, 1, 1)
        BaseDatos.Ejecutar("UPDATE IVA SET CUENTADEBE = 5, CODUSUARIO = 7")
        ' The NULL credit account comes back as 0, with a single space for its number and
        ' description, and company 2 gets no row at all.
        Assert.Equal("I1|Tasa 1|1|5|2.1.05|IVA a pagar|0| | ", Campos(iva.DsRecorrerDescripcion(1, 1).Rows(0), "NUMIVA", "DESIVA", "PRIORIDAD", "CUENTADEBE", "NUMCUENTADEBE", "DESCUENTADEBE", "CUENTAHABER", "NUMCUENTAHABER", "DESCUENTAHABER"))
        Assert.Equal(0, iva.DsRecorrerDescripcion(1, 2).Rows.Count)
        Dim v As DataRow = iva.DsRecorrerDescripcionVenta(1, 1).Tables(0).Rows(0)
        ' The sales variant returns a DataSet and shows the missing credit account as 0 with empty
        ' strings, not spaces. CODUSUARIO 7 comes from the UPDATE above.
        Assert.Equal("I1|Tasa 1|7|5|2.1.05|IVA a pagar|0||", Campos(v, "NUMIVA", "DESIVA", "CODUSUARIO", "CODCUENTADEBE", "NUMCUENTADEBE", "DESCUENTADEBE", "CODCUENTAHABER", "NUMCUENTAHABER", "DESCUENTAHABER"))
        Assert.Equal({10D, 11D}, {CDec(v("PORCENTAJEIVA")), CDec(v("COHEFICIENTE"))})
    End Sub

End Class
