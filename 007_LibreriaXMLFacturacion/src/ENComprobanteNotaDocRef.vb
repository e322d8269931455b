''' <summary>
''' Data holder for a referenced document, linked through IdComprobante. FechaDocRef is kept as a
''' String, not a date.
''' </summary>
Public Class ENComprobanteNotaDocRef
	Public Property IdComprobanteNotaCreditoDocRef As Integer
	Public Property IdComprobante As Integer
	Public Property Serie As String
	Public Property Numero As String
	Public Property TipoComprobante As String
    Public Property FechaDocRef As String
End Class
