''' <summary>
''' Code and value pair, both strings, linked to a parent record through IdComprobante.
''' </summary>
Public Class ENComprobantePropiedadesAdicionales
	Public Property IdComprobantePropiedadesAdicionales As Integer
	Public Property IdComprobante As Integer
	Public Property Codigo As String
	Public Property Valor As String
End Class
