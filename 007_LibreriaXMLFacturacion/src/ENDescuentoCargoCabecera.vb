''' <summary>
''' Holds a document-level discount or charge tied to IdComprobante. Monto is Decimal, but
''' PorcentajeAplicado and MontoBase are Double, so any arithmetic that combines them converts
''' between the two types.
''' </summary>
Public Class ENDescuentoCargoCabecera
    Public Property IdDescuentoCargoCabecera As Integer
    Public Property IdComprobante As Integer
    Public Property Monto As Decimal
    Public Property Descripcion As String
    Public Property Indicador As Integer
    Public Property CodigoMotivo As String
    Public Property PorcentajeAplicado As Double
    Public Property MontoBase As Double
End Class
