''' <summary>
''' Holds a discount or charge on one detail line, keyed by IdComprobanteDetalle. Unlike the header
''' version, Porcentaje is Decimal, while MontoBase remains Double.
''' </summary>
Public Class ENDescuentoCargoDetalle
    Public Property IdDescuentoCargoCabecera As Integer
    Public Property IdComprobanteDetalle As Integer
    Public Property Monto As Decimal
    Public Property Descripcion As String
    Public Property Indicador As Integer
    Public Property Porcentaje As Decimal
    Public Property CodigoAplicado As String
    Public Property MontoBase As Double
End Class
