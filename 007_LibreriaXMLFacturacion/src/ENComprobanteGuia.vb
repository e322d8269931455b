''' <summary>
''' Data holder for a referenced document, linked to its parent record through IdComprobante, with
''' Fecha stored as a DateTime.
''' </summary>
Public Class ENComprobanteGuia
	Public Property IdComprobanteGuia As Integer
	Public Property IdComprobante As Integer
	Public Property Numero As String
	Public Property Serie As String
	Public Property Codigo As String
	Public Property TipoDocReferencia As String
	Public Property Fecha As DateTime
End Class
