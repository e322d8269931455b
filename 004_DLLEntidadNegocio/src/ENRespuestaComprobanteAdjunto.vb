''' <summary>
''' Answer of ConsultarComprobanteAdjunto: Respuesta 0 with ListaAdjuntos, 1 when there are no
''' records, 2 on error.
''' </summary>
Public Class ENRespuestaComprobanteAdjunto

    Public Property Respuesta As Integer
    Public Property Descripcion As String
    Public Property ListaAdjuntos As List(Of ENListaAdjutos)

End Class
