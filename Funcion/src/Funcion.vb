''' <summary>
''' Look-ups and helpers shared by the data-layer classes. Table and column names come from the
''' callers' code; values always go in as parameters.
''' </summary>
Public Class Funcion

    Private ser As New BD.ABD

    ''' <summary>
    ''' The highest value of campo in tabla plus one (1 for an empty table), read through the connection
    ''' given and inside the caller's transaction when one is given. The read locks the table's range
    ''' until that transaction ends, so two callers never get the same number.
    ''' </summary>
    Public Function MaximoMas1(ByVal campo As String, ByVal tabla As String, ByVal conexion As SqlConnection, Optional ByVal transaccion As SqlTransaction = Nothing) As Long
        Using cmd As New SqlCommand("SELECT ISNULL(MAX(" & campo & "), 0) + 1 FROM " & tabla & " WITH (UPDLOCK, HOLDLOCK)", conexion, transaccion)
            Return CLng(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>True when some row of the company has campoPrioridad = 1.</summary>
    Public Function ExistePrioridad(ByVal tabla As String, ByVal campoCodigo As String, ByVal codEmpresa As Long, ByVal campoEmpresa As String, ByVal campoPrioridad As String) As Boolean
        Return Consultar("SELECT COUNT(" & campoCodigo & ") FROM " & tabla & " WHERE " & campoPrioridad & " = 1 AND " & campoEmpresa & " = @VALOR", codEmpresa) > 0
    End Function

    ''' <summary>Sets campoPrioridad to valor in every row of the company, recording who changed them and when; inside the caller's transaction when one is given.</summary>
    Public Sub EstablerPrioridad(ByVal tabla As String, ByVal codUsuario As Long, ByVal codEmpresa As Long, ByVal campoUsuario As String, ByVal campoFecha As String, ByVal campoEmpresa As String, ByVal campoPrioridad As String, ByVal valor As Integer, Optional ByVal transaccion As SqlTransaction = Nothing)
        Dim conexion As SqlConnection = If(transaccion Is Nothing, ser.Abrir(), transaccion.Connection)
        Try
            Using cmd As New SqlCommand("UPDATE " & tabla & " SET " & campoPrioridad & " = @PRIORIDAD, " & campoUsuario & " = @USUARIO, " & campoFecha & " = GETDATE() WHERE " & campoEmpresa & " = @EMPRESA", conexion, transaccion)
                cmd.Parameters.AddWithValue("@PRIORIDAD", valor)
                cmd.Parameters.AddWithValue("@USUARIO", codUsuario)
                cmd.Parameters.AddWithValue("@EMPRESA", codEmpresa)
                cmd.ExecuteNonQuery()
            End Using
        Finally
            If transaccion Is Nothing Then ser.Cerrar(conexion)
        End Try
    End Sub

    ''' <summary>campo (a column or an expression) of the company's row whose campoCodigo is codigo; "" when there is none.</summary>
    Public Function Descripcion_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCodigo As String, ByVal codigo As Object, ByVal codEmpresa As Long) As String
        Dim valor As Object = Consultar("SELECT RTRIM(" & campo & ") FROM " & tabla & " WHERE " & campoCodigo & " = @VALOR AND CODEMPRESA = @EMPRESA", codigo, codEmpresa)
        Return If(valor Is Nothing OrElse IsDBNull(valor), "", CStr(valor))
    End Function

    ''' <summary>campo of the company's row whose campoCondicion is valor; 0 when there is none.</summary>
    Public Function Validar_Tabla(ByVal campo As String, ByVal tabla As String, ByVal campoCondicion As String, ByVal valor As Object, ByVal codEmpresa As Long) As Long
        Return Consultar("SELECT ISNULL(MAX(" & campo & "), 0) FROM " & tabla & " WHERE " & campoCondicion & " = @VALOR AND CODEMPRESA = @EMPRESA", valor, codEmpresa)
    End Function

    ''' <summary>campo of the row whose campoCondicion is valor, in any company; 0 when there is none.</summary>
    Public Function Validar_Tabla_Sin_Empresa(ByVal campo As String, ByVal tabla As String, ByVal campoCondicion As String, ByVal valor As Object) As Long
        Return Consultar("SELECT ISNULL(MAX(" & campo & "), 0) FROM " & tabla & " WHERE " & campoCondicion & " = @VALOR", valor)
    End Function

    ' Runs a one-value query on a connection of its own; @VALOR and @EMPRESA take the values given.
    Private Function Consultar(ByVal sql As String, ByVal valor As Object, Optional ByVal codEmpresa As Long = 0) As Object
        Dim conexion As SqlConnection = ser.Abrir()
        Try
            Using cmd As New SqlCommand(sql, conexion)
                cmd.Parameters.AddWithValue("@VALOR", valor)
                cmd.Parameters.AddWithValue("@EMPRESA", codEmpresa)
                Return cmd.ExecuteScalar()
            End Using
        Finally
            ser.Cerrar(conexion)
        End Try
    End Function

#Region " Numeros en letras "
    Private Shared ReadOnly Unidades() As String = {"", "UNO", "DOS", "TRES", "CUATRO", "CINCO", "SEIS", "SIETE", "OCHO", "NUEVE", "DIEZ", _
        "ONCE", "DOCE", "TRECE", "CATORCE", "QUINCE", "DIECISEIS", "DIECISIETE", "DIECIOCHO", "DIECINUEVE", "VEINTE", _
        "VEINTIUNO", "VEINTIDOS", "VEINTITRES", "VEINTICUATRO", "VEINTICINCO", "VEINTISEIS", "VEINTISIETE", "VEINTIOCHO", "VEINTINUEVE"}
    Private Shared ReadOnly Decenas() As String = {"", "", "", "TREINTA", "CUARENTA", "CINCUENTA", "SESENTA", "SETENTA", "OCHENTA", "NOVENTA"}
    Private Shared ReadOnly Centenas() As String = {"", "CIENTO", "DOSCIENTOS", "TRESCIENTOS", "CUATROCIENTOS", "QUINIENTOS", "SEISCIENTOS", "SETECIENTOS", "OCHOCIENTOS", "NOVECIENTOS"}

    ''' <summary>
    ''' The amount in Spanish words, in capitals, as receipts and invoices print it: 1.234.567 gives
    ''' "UN MILLON DOSCIENTOS TREINTA Y CUATRO MIL QUINIENTOS SESENTA Y SIETE". Cents, when there are
    ''' any, follow as "CON nn/100".
    ''' </summary>
    Public Shared Function NumeroaLetras(ByVal numero As Decimal) As String
        numero = Math.Abs(numero)
        Dim entero As Decimal = Decimal.Truncate(numero)
        Dim texto As String = If(entero = 0, "CERO", Grupo(entero))
        Dim centavos As Integer = CInt(Decimal.Round((numero - entero) * 100))
        If centavos > 0 Then texto &= " CON " & centavos.ToString("00") & "/100"
        Return texto
    End Function

    ' Words for 1 to 999.999.999.999.999 ("UNO" at the end; the caller shortens it before MIL and MILLON).
    Private Shared Function Grupo(ByVal n As Decimal) As String
        If n >= 1000000000000D Then Return Escala(Decimal.Truncate(n / 1000000000000D), "BILLON", "BILLONES") & Resto(n Mod 1000000000000D)
        If n >= 1000000D Then Return Escala(Decimal.Truncate(n / 1000000D), "MILLON", "MILLONES") & Resto(n Mod 1000000D)
        If n >= 1000D Then Return If(n < 2000D, "MIL", Apocope(Grupo(Decimal.Truncate(n / 1000D))) & " MIL") & Resto(n Mod 1000D)
        Dim c As Integer = CInt(Decimal.Truncate(n / 100D)), r As Integer = CInt(n Mod 100D)
        If n = 100D Then Return "CIEN"
        Dim texto As String = Centenas(c)
        If r > 0 Then texto = (texto & " " & If(r < 30, Unidades(r), Decenas(r \ 10) & If(r Mod 10 > 0, " Y " & Unidades(r Mod 10), ""))).Trim()
        Return texto
    End Function

    Private Shared Function Escala(ByVal n As Decimal, ByVal singular As String, ByVal plural As String) As String
        Return If(n = 1D, "UN " & singular, Apocope(Grupo(n)) & " " & plural)
    End Function

    Private Shared Function Resto(ByVal n As Decimal) As String
        Return If(n = 0D, "", " " & Grupo(n))
    End Function

    ' "UNO" becomes "UN" before a noun: VEINTIUN MIL, TREINTA Y UN MILLONES.
    Private Shared Function Apocope(ByVal texto As String) As String
        If texto.EndsWith("UNO") Then Return texto.Substring(0, texto.Length - 1)
        Return texto
    End Function
#End Region

End Class
