''' <summary>
''' Checks that Funcion.NumeroaLetras turns a Decimal amount into upper-case Spanish words. The
''' cases cover zero, the teens, "Y" between tens and units, and CIEN against CIENTO. They also
''' cover the short UN and VEINTIUN before MIL and MILLON, the plural MILLONES, and a thousand
''' million written as MIL MILLONES.
''' </summary>
Public Class FuncionPrueba

    <Fact>
    Public Sub NumeroaLetrasEscribeElImporteEnPalabras()
        Assert.Equal("CERO", Funcion.Funcion.NumeroaLetras(0D))
        Assert.Equal("UNO", Funcion.Funcion.NumeroaLetras(1D))
        Assert.Equal("QUINCE", Funcion.Funcion.NumeroaLetras(15D))
        Assert.Equal("VEINTIDOS", Funcion.Funcion.NumeroaLetras(22D))
        Assert.Equal("CUARENTA Y CINCO", Funcion.Funcion.NumeroaLetras(45D))
        Assert.Equal("CIEN", Funcion.Funcion.NumeroaLetras(100D))
        Assert.Equal("CIENTO UNO", Funcion.Funcion.NumeroaLetras(101D))
        Assert.Equal("QUINIENTOS", Funcion.Funcion.NumeroaLetras(500D))
        Assert.Equal("SETECIENTOS SETENTA Y SIETE", Funcion.Funcion.NumeroaLetras(777D))
        Assert.Equal("MIL", Funcion.Funcion.NumeroaLetras(1000D))
        Assert.Equal("MIL NOVECIENTOS", Funcion.Funcion.NumeroaLetras(1900D))
        Assert.Equal("VEINTIUN MIL", Funcion.Funcion.NumeroaLetras(21000D))
        Assert.Equal("CIEN MIL", Funcion.Funcion.NumeroaLetras(100000D))
        Assert.Equal("UN MILLON DOSCIENTOS TREINTA Y CUATRO MIL QUINIENTOS SESENTA Y SIETE", Funcion.Funcion.NumeroaLetras(1234567D))
        Assert.Equal("DOS MILLONES", Funcion.Funcion.NumeroaLetras(2000000D))
        Assert.Equal("MIL MILLONES", Funcion.Funcion.NumeroaLetras(1000000000D))
        ' A fractional amount keeps the words for the whole part and adds the cents as CON n/100,
        ' so 10.5 gives DIEZ CON 50/100.
        Assert.Equal("DIEZ CON 50/100", Funcion.Funcion.NumeroaLetras(10.5D))
    End Sub

End Class
