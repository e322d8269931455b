''' <summary>
''' Otros montos adicionales del comprobante (por ejemplo el código 3001)
''' </summary>
Public Class ENComprobanteMontosAdicionalesOtros
    Public Property Codigo As String
    Public Property Monto As Decimal
End Class
