''' <summary>
''' Answer of ConsultarComprobantesExternos: the result code, its description and the documents
''' found.
''' </summary>
Public Class ENRespuestaExternos

    Public Property Respuesta As Integer
    Public Property Descripcion As String
    Public Property ListaComprobantesExternos As List(Of ENComprobanteExternos)

End Class
