''' <summary>
''' Holds one charge amount with its Indicador and currency, linked to a detail line through
''' IdConsolidadoDetalle.
''' </summary>
Public Class ENConsolidadoBoletasDetalleOtrosCargos
    Public Property IdOtrosCargos As Integer
    Public Property IdConsolidadoDetalle As Integer
    Public Property Indicador As String
    Public Property Importe As Decimal
    Public Property Moneda As String
End Class
