''' <summary>
''' Opens and closes the connections to the database. The connection string is the one named
''' "BD" in the calling program's configuration file (connectionStrings section).
''' </summary>
Public Class ABD

    Private Shared Function CadenaConexion() As String
        Dim cadena As ConnectionStringSettings = ConfigurationManager.ConnectionStrings("BD")
        If cadena Is Nothing Then
            Throw New ConfigurationErrorsException("Falta la cadena de conexión ""BD"" en el archivo de configuración.")
        End If
        Return cadena.ConnectionString
    End Function

    ''' <summary>Opens the connection given, creating it when it is Nothing or has no connection string.</summary>
    Public Sub Abrir(ByRef conexion As SqlConnection)
        If conexion Is Nothing Then conexion = New SqlConnection
        If conexion.State <> ConnectionState.Closed Then Exit Sub
        If conexion.ConnectionString = "" Then conexion.ConnectionString = CadenaConexion()
        conexion.Open()
    End Sub

    ''' <summary>Returns a new open connection.</summary>
    Public Function Abrir() As SqlConnection
        Dim conexion As SqlConnection = Nothing
        Abrir(conexion)
        Return conexion
    End Function

    Public Sub Cerrar(ByRef conexion As SqlConnection)
        If conexion IsNot Nothing Then conexion.Close()
    End Sub

End Class
