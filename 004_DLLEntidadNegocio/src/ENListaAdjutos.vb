''' <summary>
''' One pending attachment of ConsultarComprobanteAdjunto, as text.
''' </summary>
Public Class ENListaAdjutos

    Public Property Item As String
    Public Property RucEmisor As String
    Public Property RucReceptor As String
    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property NombreAdjunto As String

End Class
