''' <summary>
''' Holds one detail line of a consolidated batch: its document type, a Serie with a
''' NumeroInicial-to-NumeroFinal range, and an Importe with currency. IdConsolidado links it to the
''' header. Its three child lists (IGV affectation amounts, tributes and other charges) start empty,
''' so callers can Add to them directly. Each child links back through IdConsolidadoDetalle.
''' </summary>
Public Class ENConsolidadoBoletasDetalle
    Public Property IdConsolidadoDetalle As Integer
    Public Property IdConsolidado As Integer
    Public Property Item As Integer
    Public Property IdTipoDocumento As Integer
    Public Property CodigoTipoDocumento As String
    Public Property Importe As Decimal
    Public Property Serie As String
    Public Property NumeroInicial As Integer
    Public Property NumeroFinal As Integer
    Public Property Moneda As String
    Public Property ConsolidadoBoletasDetalleImportes As List(Of ENConsolidadoBoletasDetalleAfectacionIgv) = New List(Of ENConsolidadoBoletasDetalleAfectacionIgv)
    Public Property ConsolidadoBoletasDetalleImpuestos As List(Of ENConsolidadoBoletasDetalleTributos) = New List(Of ENConsolidadoBoletasDetalleTributos)
    Public Property ConsolidadoBoletasDetalleOtrosCargos As List(Of ENConsolidadoBoletasDetalleOtrosCargos) = New List(Of ENConsolidadoBoletasDetalleOtrosCargos)
End Class
