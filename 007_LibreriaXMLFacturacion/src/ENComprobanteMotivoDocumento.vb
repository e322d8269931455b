''' <summary>
''' Holds a referenced serie, number and reason code for a parent record. The constructor starts
''' Sustentos as an empty list, so callers can add entries without first checking for Nothing.
''' </summary>
Public Class ENComprobanteMotivoDocumento
	Public Property IdComprobanteMotivoDocumento As Integer
	Public Property IdComprobante As Integer
    Public Property SerieDocRef As String
    Public Property NumeroDocRef As String
    Public Property CodigoMotivoEmision As String
    Public Property Sustentos As List(Of ENComprobanteMotivoDocumentoSustento)
    Public Sub New()
        Me.Sustentos = New List(Of ENComprobanteMotivoDocumentoSustento)
    End Sub
End Class
