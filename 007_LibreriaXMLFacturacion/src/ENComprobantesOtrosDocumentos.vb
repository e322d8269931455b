''' <summary>
''' Data holder for another referenced document, linked through IdComprobante. FechaEmision is a
''' String, unlike the DateTime Fecha in ENComprobanteGuia.
''' </summary>
Public Class ENComprobantesOtrosDocumentos
	Public Property IdComprobanteOtrosDocumentos As Integer
	Public Property IdComprobante As Integer
	Public Property Serie As String
	Public Property Numero As String
	Public Property Codigo As String
	Public Property TipoDocReferencia As String
	Public Property FechaEmision As String
End Class
