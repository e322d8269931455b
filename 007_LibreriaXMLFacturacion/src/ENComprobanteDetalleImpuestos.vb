''' <summary>
''' Plain data holder for one tax entry of a detail row, linked to it through IdComprobanteDetalle.
''' The amounts and ImpuestoPorcentual are Decimal, but MontoBase and TasaAplicada are Double and
''' ImpGratuito is Integer, so arithmetic that mixes them needs explicit conversions.
''' </summary>
Public Class ENComprobanteDetalleImpuestos
	Public Property IdComprobanteDetalleImpuestos As Integer
	Public Property IdComprobanteDetalle As Integer
	Public Property ImporteTributo As Decimal
	Public Property ImpGratuito As Integer
	Public Property ImpuestoPorcentual As Decimal
	Public Property ImporteExplicito As Decimal
	Public Property AfectacionIGV As String
	Public Property SistemaISC As String
	Public Property CategoriaTributo As String
	Public Property TipoTributo As String
	Public Property CodigoTributo As String
	Public Property DesTributo As String
	Public Property CodigoUN As String
	Public Property CodigoCategoriaTributo As String
	Public Property MontoBase As Double
	Public Property TasaAplicada As Double
End Class
