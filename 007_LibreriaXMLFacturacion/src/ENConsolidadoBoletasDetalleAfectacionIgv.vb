''' <summary>
''' Holds one Importe and currency for a CodigoTipoAfectacionIgv code, belonging to the detail line
''' named by IdConsolidadoDetalle.
''' </summary>
Public Class ENConsolidadoBoletasDetalleAfectacionIgv
    Public Property IdConsolidadoDetalleAfectacionIgv As Integer
    Public Property IdConsolidadoDetalle As Integer
    Public Property CodigoTipoAfectacionIgv As String
    Public Property Importe As Decimal
    Public Property Moneda As String
End Class
