''' <summary>
''' Holds a Sustento text tied to its parent record through IdComprobanteMotivoDocumento.
''' </summary>
Public Class ENComprobanteMotivoDocumentoSustento
    Public Property IdComprobanteSustentoMotivoDocumento As Integer
    Public Property IdComprobanteMotivoDocumento As Integer
    Public Property Sustento As String
End Class
