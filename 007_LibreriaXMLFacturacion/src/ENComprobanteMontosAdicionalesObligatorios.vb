''' <summary>
''' Montos adicionales obligatorios del comprobante (códigos 1001, 1002, 1003)
''' </summary>
Public Class ENComprobanteMontosAdicionalesObligatorios
    Public Property Codigo As String
    Public Property Monto As Decimal
End Class
