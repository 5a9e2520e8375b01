' Test helper shared by the VB test projects: starts the SQL Server stand-in (stubs/SqlStandIn) with
' the schema db/schema.sql on the port of the "BD" connection string in the project's App.config,
' sets the es-PY culture the parts expect, and reads and writes rows directly for the tests.

Public NotInheritable Class BaseDatos

    Private Shared servidor As Process
    Private Shared ReadOnly bloqueo As New Object

    ''' <summary>Starts the stand-in once for the test assembly and sets the es-PY culture on this thread.</summary>
    Public Shared Sub Iniciar()
        Dim cultura As New CultureInfo("es-PY")
        Thread.CurrentThread.CurrentCulture = cultura
        CultureInfo.DefaultThreadCurrentCulture = cultura
        SyncLock bloqueo
            If servidor IsNot Nothing Then Exit Sub
            Dim raiz As String = AppDomain.CurrentDomain.BaseDirectory
            Do Until File.Exists(Path.Combine(raiz, "CapaDatos.slnx"))
                raiz = Path.GetDirectoryName(raiz.TrimEnd(Path.DirectorySeparatorChar))
            Loop
            Dim programa As String = Directory.GetFiles(Path.Combine(raiz, "stubs", "SqlStandIn", "bin"), "SqlStandIn.dll", SearchOption.AllDirectories).OrderByDescending(Function(f) File.GetLastWriteTimeUtc(f)).First()
            Dim puerto As String = New SqlConnectionStringBuilder(Cadena()).DataSource.Split(","c)(1)
            Dim inicio As New ProcessStartInfo("dotnet", """" & programa & """ " & puerto & " """ & Path.Combine(raiz, "db", "schema.sql") & """ --stdin") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardInput = True}
            servidor = Process.Start(inicio)
            If servidor.StandardOutput.ReadLine() <> "ready" Then Throw New InvalidOperationException("El servidor de pruebas no arrancó.")
            AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Detener()
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Detener()
        End SyncLock
    End Sub

    Private Shared Sub Detener()
        Try
            If Not servidor.HasExited Then servidor.Kill()
        Catch
        End Try
    End Sub

    Private Shared Function Cadena() As String
        Return ConfigurationManager.ConnectionStrings("BD").ConnectionString
    End Function

    ''' <summary>Runs sql with @P0, @P1... taking the values given; returns the rows it changed.</summary>
    Public Shared Function Ejecutar(ByVal sql As String, ByVal ParamArray valores() As Object) As Integer
        Using cn As New SqlConnection(Cadena()), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@P" & i, If(valores(i), DBNull.Value))
            Next
            cn.Open()
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>The rows sql gives back.</summary>
    Public Shared Function Tabla(ByVal sql As String) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter(sql, Cadena())
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>The first value sql gives back.</summary>
    Public Shared Function Valor(ByVal sql As String) As Object
        Dim dt As DataTable = Tabla(sql)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>Deletes every row of the tables named.</summary>
    Public Shared Sub Vaciar(ByVal ParamArray tablas() As String)
        For Each t As String In tablas
            Ejecutar("DELETE FROM " & t)
        Next
    End Sub

End Class
