' Both closing classes write the same tables, so their tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Seed rows and the balance grid of the closing screen, shared by both closing classes' tests.
Friend Module Datos

    Friend Sub Cierre(num As Integer, caja As Integer, empresa As Integer, fecha As Date, Optional turno As Integer = 1)
        BaseDatos.Ejecutar("INSERT INTO CAJACIERRE(NUMCIERRE, NUMCAJA, CODEMPRESA, CODTURNO, FECCIERRE) VALUES(@P0, @P1, @P2, @P3, @P4)", num, caja, empresa, turno, fecha)
    End Sub

    Friend Sub Saldo(num As Integer, moneda As Integer, saldo As Decimal)
        BaseDatos.Ejecutar("INSERT INTO CAJASALDO(NUMCIERRE, CODMONEDA, COTIZACION1, COTIZACION2, SALDOINICIAL, SALDOCIERRE) VALUES(@P0, @P1, 7000, 7100, 0, @P2)", num, moneda, saldo)
    End Sub

    ' One row of the grid, amounts as the screen shows them.
    Friend Function Grilla(moneda As Integer, importe As String) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("CodMoneda", GetType(Integer))
        dt.Columns.Add("Cotizacion1")
        dt.Columns.Add("Cotizacion2")
        dt.Columns.Add("Importe")
        dt.Rows.Add(moneda, "7.500,50", "7.600,00", importe)
        Return dt
    End Function

    ' The rows of sql as "a;b | c;d", dates dd/mm/yyyy and numbers without trailing zeros.
    Friend Function Filas(sql As String) As String
        Return String.Join(" | ", BaseDatos.Tabla(sql).Rows.Cast(Of DataRow).Select(Function(r) String.Join(";", r.ItemArray.Select(
            Function(v) If(TypeOf v Is Date, CDate(v).ToString("dd/MM/yyyy"), If(TypeOf v Is Decimal, CDec(v).ToString("0.####"), Convert.ToString(v)))))))
    End Function

    ' Currencies 1 and 2 of company 1 and 3 of company 2; currency 2 has an older and a newer rate.
    Friend Sub Cotizaciones()
        BaseDatos.Vaciar("MONEDA", "COTIZACION")
        For Each m In {"1, 'GUARANIES  ', 1", "2, 'DOLAR', 1", "3, 'REAL', 2"}
            BaseDatos.Ejecutar("INSERT INTO MONEDA(CODMONEDA, DESMONEDA, CODEMPRESA) VALUES(" & m & ")")
        Next
        For Each c In {"1, '10/03/2024', 1, 1", "2, '01/03/2024', 7000, 7100", "2, '10/03/2024', 7300, 7400", "3, '10/03/2024', 1300, 1400"}
            BaseDatos.Ejecutar("INSERT INTO COTIZACION(CODMONEDA, FECHAMOVIMIENTO, FACTORCOBRO, FACTORVENTA) VALUES(" & c & ")")
        Next
    End Sub

    Friend Function Leer(rdr As SqlDataReader) As String
        Dim filas As New List(Of String)
        Using rdr
            While rdr.Read()
                filas.Add(rdr("DESMONEDA") & ";" & CDec(rdr("FACTORCOBRO")).ToString("0.##") & ";" & CDec(rdr("FACTORVENTA")).ToString("0.##") & ";" & rdr("FECHA"))
            End While
        End Using
        filas.Sort()
        Return String.Join(" | ", filas)
    End Function

End Module

Public Class CierreCaja2Prueba

    Private ReadOnly caja As New SentCierreCaja2.CierreCaja()

    Sub New()
        BaseDatos.Iniciar()
        BaseDatos.Vaciar("CAJACIERRE", "CAJASALDO")
    End Sub

    ' Company 2: the previous closing's balances of that company are carried over.
    <Fact>
    Public Sub RealizarCierre_GrabaCabeceraYSaldos()
        Cierre(1, 1, 2, New Date(2024, 3, 10))
        Saldo(1, 1, 100000) : Saldo(1, 2, 50) : Saldo(1, 3, 0)

        Assert.True(caja.RealizarCierre(1, 5, 7, 2, "15/03/2024", Grilla(1, "1.234.567,89")))

        Assert.Equal("1;5;7;2;10/03/2024;15/03/2024", Filas("SELECT NUMCAJA, CODCOBRADOR, CODUSUARIO, CODEMPRESA, FECAPERTURA, FECCIERRE FROM CAJACIERRE WHERE NUMCIERRE = 2"))
        Assert.Equal("1;7500,5;7600;100000;1234567,89 | 2;7000;7100;50;0",
                     Filas("SELECT CODMONEDA, COTIZACION1, COTIZACION2, SALDOINICIAL, SALDOCIERRE FROM CAJASALDO WHERE NUMCIERRE = 2 ORDER BY CODMONEDA"))
    End Sub

    ' Register 2's later closing must not count for register 1.
    <Fact>
    Public Sub RealizarCierre_SaldoInicialDelCierreAnteriorDeLaCaja()
        Cierre(1, 1, 1, New Date(2024, 3, 10))
        Saldo(1, 1, 100000) : Saldo(1, 2, 50)
        Cierre(2, 2, 1, New Date(2024, 3, 12))
        Saldo(2, 1, 777)

        Assert.True(caja.RealizarCierre(1, 5, 7, 1, "15/03/2024", Grilla(1, "1.000")))

        Assert.Equal("1;100000;1000 | 2;50;0", Filas("SELECT CODMONEDA, SALDOINICIAL, SALDOCIERRE FROM CAJASALDO WHERE NUMCIERRE = 3 ORDER BY CODMONEDA"))
    End Sub

    <Fact>
    Public Sub RealizarCierre_PrimerCierreAbreConSuFechaYSaldoCero()
        Assert.True(caja.RealizarCierre(1, 5, 7, 1, "15/03/2024", Grilla(1, "1.000")))

        Assert.Equal("1;15/03/2024;15/03/2024;0;1000", Filas("SELECT C.NUMCIERRE, FECAPERTURA, FECCIERRE, SALDOINICIAL, SALDOCIERRE FROM CAJACIERRE C, CAJASALDO S WHERE C.NUMCIERRE = S.NUMCIERRE"))
    End Sub

    <Fact>
    Public Sub VerificarCierre_ComparaConElUltimoCierreDeLaCaja()
        Cierre(1, 1, 1, New Date(2024, 3, 10), 1)
        Cierre(2, 1, 1, New Date(2024, 3, 12), 2)

        Assert.True(caja.VerificarCierre(1, 1, "15/03/2024", ">", 1))
        Assert.False(caja.VerificarCierre(1, 1, "11/03/2024", ">", 1))
    End Sub

    ' Only the shift's closings count; an operator outside the list is refused though "!=" would match.
    <Fact>
    Public Sub VerificarCierre_FiltraTurnoYRechazaOperador()
        Cierre(1, 1, 1, New Date(2024, 3, 10), 1)

        Assert.False(caja.VerificarCierre(1, 1, "15/03/2024", ">", 2))
        Assert.False(caja.VerificarCierre(1, 1, "15/03/2024", "!=", 1))
    End Sub

    <Fact>
    Public Sub RecorrerCotizacion_UltimaCotizacionDeCadaMoneda()
        Cotizaciones()

        Assert.Equal("DOLAR;7300;7400;10/03/2024 | GUARANIES;1;1;10/03/2024", Leer(caja.RecorrerCotizacion(1)))
    End Sub

End Class
