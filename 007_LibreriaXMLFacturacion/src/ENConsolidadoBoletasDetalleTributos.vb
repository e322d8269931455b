''' <summary>
''' Holds one tax entry of a detail line: the tribute code, description and CodigoUN, plus two
''' Decimal amounts, ImporteTotal and ImporteExplicito, sharing one currency.
''' </summary>
Public Class ENConsolidadoBoletasDetalleTributos
    Public Property IdConsolidadoDetalleTributo As Integer
    Public Property IdConsolidadoDetalle As Integer
    Public Property CodigoTributo As String
    Public Property DesTributo As String
    Public Property CodigoUN As String
    Public Property ImporteTotal As Decimal
    Public Property ImporteExplicito As Decimal
    Public Property Moneda As String
End Class
