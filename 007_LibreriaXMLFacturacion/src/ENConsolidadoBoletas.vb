''' <summary>
''' Carries one consolidated batch: Fecha as a Date, with the emission and generation dates as
''' strings, plus the total, currency, barcode bytes and detail lines. The detail list starts empty
''' rather than Nothing, so callers can add lines to it directly.
''' </summary>
Public Class ENConsolidadoBoletas
    Public Property IdConsolidado As Integer
    Public Property CodigoGenerado As String
    Public Property Fecha As Date
    Public Property FechaEmision As String
    Public Property FechaGeneracion As String
    Public Property Notas As String
    Public Property ImporteTotal As Decimal
    Public Property Moneda As String
    Public Property CodigodeBarras As Byte()
    Public Property ConsolidadoBoletasDetalle As List(Of ENConsolidadoBoletasDetalle) = New List(Of ENConsolidadoBoletasDetalle)
End Class
