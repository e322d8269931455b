''' <summary>
''' Forma de pago del comprobante
''' </summary>
Public Class ENFormaPago
    Public Property CodigoFormaPago As String
    Public Property FechaVencimiento As Date
    Public Property DiasVencimiento As Integer
End Class
