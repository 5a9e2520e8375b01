''' <summary>
''' Checks SentPrecioPrioridad.sentPrecioPrioridad, which keeps ORDEN a dense 1..n sequence within
''' each company. Inserting or moving a priority shifts the others of the same company to make room,
''' and rows of other companies stay where they are. Each test starts from empty tables and seeds
''' code i at order i.
''' </summary>
Public Class PrecioPrioridadPrueba

    Private ReadOnly prioridad As New SentPrecioPrioridad.sentPrecioPrioridad

    Sub New()
        BaseDatos.Iniciar()
        BaseDatos.Vaciar("PRECIOPRIORIDAD", "AUDITORIATABLA")
    End Sub

    ' Priorities 1 to n of company 1, code i at order i.
    Private Shared Sub Sembrar(ByVal n As Integer)
        ' @P0 is bound to both the code and the order, so row i gets order i.
        For i As Integer = 1 To n
            BaseDatos.Ejecutar("INSERT INTO PRECIOPRIORIDAD(CODPRIORIDAD, NUMPRIORIDAD, DESPRIORIDAD, ORDEN, CODEMPRESA) VALUES(@P0, @P1, @P2, @P0, 1)", i, "P" & i, "Prioridad " & i)
        Next
    End Sub

    ' "code:order" of every priority, by code.
    Private Shared Function Ordenes() As String
        Return Pares("SELECT CODPRIORIDAD, ORDEN FROM PRECIOPRIORIDAD ORDER BY CODPRIORIDAD")
    End Function

    <Fact>
    Public Sub InsertarEnElOrden3CorreLosSiguientes()
        Sembrar(5)
        ' The new priority goes in at order 3. The rows at orders 3, 4 and 5 move to 4, 5 and 6,
        ' and the new code 6 takes order 3.
        Assert.True(prioridad.Insertar("P6", "Nueva", 3, 6, 7, 1))
        Assert.Equal("1:1 2:2 3:4 4:5 5:6 6:3", Ordenes())
        Assert.Equal("P6|Nueva|7|1", Campos(BaseDatos.Tabla("SELECT * FROM PRECIOPRIORIDAD WHERE CODPRIORIDAD = 6").Rows(0), "NUMPRIORIDAD", "DESPRIORIDAD", "CODUSUARIO", "CODEMPRESA"))
        Assert.Equal({"P6|Nueva|1|0|0|7|1"}, Auditado("Prioridad de Precio"))
    End Sub

    <Fact>
    Public Sub ModificarMueveHaciaAtrasYHaciaAdelante()
        Sembrar(5)
        ' Moving code 2 from order 2 to order 5 pulls orders 3 to 5 down by one. The reverse call
        ' below pushes orders 2 to 4 back up, which restores the seeded state.
        Assert.True(prioridad.Modificar(2, "P2", "Segunda", 5, 2, 7, 1))
        Assert.Equal("1:1 2:5 3:2 4:3 5:4", Ordenes())
        Assert.True(prioridad.Modificar(2, "P2", "Segunda", 2, 5, 7, 1))
        Assert.Equal("1:1 2:2 3:3 4:4 5:5", Ordenes())
        Assert.Equal("Segunda", BaseDatos.Valor("SELECT DESPRIORIDAD FROM PRECIOPRIORIDAD WHERE CODPRIORIDAD = 2"))
        Assert.Equal({"P2|Segunda|0|1|0|7|1", "P2|Segunda|0|1|0|7|1"}, Auditado("Prioridad de Precio"))
    End Sub

    <Fact>
    Public Sub InsertarYModificarNoMuevenLasDeOtraEmpresa()
        Sembrar(5)
        BaseDatos.Ejecutar("INSERT INTO PRECIOPRIORIDAD(CODPRIORIDAD, ORDEN, CODEMPRESA) VALUES(9, 3, 2)")
        ' The new code is 10, one above company 2's code 9. The order shift only touches company
        ' 1, so codes 9 and 10 both end up at order 3.
        Assert.True(prioridad.Insertar("P10", "Nueva", 3, 6, 7, 1))
        Assert.Equal("1:1 2:2 3:4 4:5 5:6 9:3 10:3", Ordenes())
        ' Only company 1 rows at orders 3 to 5 move down: code 10 goes from 3 to 2, code 3 from 4
        ' to 3 and code 4 from 5 to 4. Code 5 at order 6 is outside that range and stays.
        Assert.True(prioridad.Modificar(2, "P2", "Segunda", 5, 2, 7, 1))
        Assert.Equal("1:1 2:5 3:3 4:4 5:6 9:3 10:2", Ordenes())
    End Sub

    <Fact>
    Public Sub EliminarBorraLaPrioridadYLoAudita()
        Sembrar(2)
        Assert.True(prioridad.Eliminar(2, "P2", "Prioridad 2", 2, 2, 7, 1))
        Assert.Equal("1:1", Ordenes())
        Assert.Equal({"P2|Prioridad 2|0|0|1|7|1"}, Auditado("Prioridad de Precio"))
    End Sub

    <Fact>
    Public Sub DsRecorrerCodigoDaLasDeLaEmpresa()
        Sembrar(2)
        BaseDatos.Ejecutar("INSERT INTO PRECIOPRIORIDAD(CODPRIORIDAD, ORDEN, CODEMPRESA) VALUES(9, 1, 2)")
        Assert.Equal({1D, 2D}, Columna(prioridad.DsRecorrerCodigo(1)))
    End Sub

    <Fact>
    Public Sub DsRecorrerDescripcionDaUnaPrioridad()
        Sembrar(2)
        Assert.Equal("P2|Prioridad 2|2", Campos(prioridad.DsRecorrerDescripcion(2).Rows(0), "NUMPRIORIDAD", "DESPRIORIDAD", "ORDEN"))
    End Sub

    <Fact>
    Public Sub NuevoRegistroDaElMayorOrdenOCero()
        Sembrar(3)
        ' The result is the highest order in the company, or 0 when the company has no priorities.
        Assert.Equal(3L, prioridad.NuevoRegistro(1))
        Assert.Equal(0L, prioridad.NuevoRegistro(5))
    End Sub

End Class
