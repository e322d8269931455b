''' <summary>
''' Pairs a payment form string with an authorization number string.
''' </summary>
Public Class ENFormaPagoFerroviario
    Public Property FormaPago As String
    Public Property NumeroAutorizacion As String
End Class
