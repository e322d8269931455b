''' <summary>
''' Mail record with nullable registration and send dates; each instance creates its own
''' Comprobante, so it is not Nothing unless reassigned.
''' </summary>
Public Class ENCorreoComprobanteConsulta

    Public Property IdCorreo As Long
    Public Property TipoCorreo As String
    Public Property De As String
    Public Property Para As String
    Public Property Asunto As String
    Public Property FechaRegistro As Date?
    Public Property FechaEnvio As Date?
    Public Property Estado As Integer
    Public Property Comprobante As New ENRespuestaComprobante

    Public Property MensajeCancelacion As String

End Class
