''' <summary>
''' Pairs MonedaOrigen and MonedaDestino strings with a Decimal TipoCambio, which is 0 until set.
''' </summary>
Public Class ENTipoCambio


    Public Property MonedaOrigen() As String
    Public Property MonedaDestino() As String
    Public Property TipoCambio() As Decimal

End Class
