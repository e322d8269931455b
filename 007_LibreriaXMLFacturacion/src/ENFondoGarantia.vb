''' <summary>
''' Fondo de garantía del comprobante
''' </summary>
Public Class ENFondoGarantia
    Public Property Monto As Decimal
    Public Property TotalPagar As Decimal
    Public Property Porcentaje As Decimal
End Class
