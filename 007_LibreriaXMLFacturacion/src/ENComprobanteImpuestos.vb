''' <summary>
''' Data holder for a document-level tax total, linked through IdComprobante. The amounts are
''' Decimal while Porcentaje and MontoBase are Double, so mixing them needs conversion.
''' </summary>
Public Class ENComprobanteImpuestos
	Public Property IdComprobanteImpuestos As Integer
	Public Property IdComprobante As Integer
	Public Property ImporteTributo As Decimal
	Public Property ImporteExplicito As Decimal
	Public Property Nombre As String
	Public Property CodigoTributo As String
	Public Property DesTributo As String
	Public Property CodigoUN As String
	Public Property Porcentaje As Double
	Public Property MontoBase As Double
End Class
