''' <summary>
''' Answer of ConsultarComprobanteIndividual: the state of one receipt, daily summary or voidance
''' notice, with its error list.
''' </summary>
Public Class ENRespuesta

    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property IdDocumentoCliente As Integer
    Public Property Respuesta As Integer
    Public Property DescripcionRespuesta As String
    Public Property FechaRespuesta As Date
    Public Property ListaError As List(Of String)

End Class
