''' <summary>
''' Data holder for extra amounts tied to a parent record through IdComprobante, with every amount
''' stored as Decimal.
''' </summary>
Public Class ENComprobanteMontosAdicionales
	Public Property IdComprobanteMontosAdicionales As Integer
	Public Property IdComprobante As Integer
	Public Property Codigo As String
	Public Property MontoPercepcion As Decimal
	Public Property MontoTotal As Decimal
	Public Property BasePercepcion As Decimal
End Class
