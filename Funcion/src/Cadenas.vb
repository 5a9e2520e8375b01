''' <summary>Text helpers of the data layer. SaldoCliente creates one and calls none of its members yet.</summary>
Public Class Cadenas
End Class
