''' <summary>
''' Data holder for a response, with file names, response text, identifiers, dates and error fields,
''' all kept as strings. It also holds a list of ENRespuestaDetalle entries. That list property
''' starts as Nothing, so callers must assign it before adding entries.
''' </summary>
Public Class ENRespuesta

    Public Property NombreXML() As String
    Public Property NombreArchivo() As String
    Public Property TipoRespuesta() As String
    Public Property Respuesta() As String
    Public Property IdTransaccion() As String
    Public Property NumeroAutogenerado() As String
    Public Property FechaEmision() As String
    Public Property FechaRespuesta() As String
    Public Property RucEmisorRespuesta() As String
    Public Property SerieFactura() As String
    Public Property CodigoError() As String
    Public Property NumeroTicket() As String
    Public Property DescripcionError() As String
    Public Property RutaArchivoRespuesta() As String
    Public Property lstENRespuestaDetalle() As List(Of ENRespuestaDetalle)
End Class
