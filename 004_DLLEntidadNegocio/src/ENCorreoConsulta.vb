''' <summary>
''' Same mail fields as ENCorreoComprobanteConsulta, without IdCorreo or Comprobante; Estado
''' defaults to 0.
''' </summary>
Public Class ENCorreoConsulta

    Public Property TipoCorreo As String
    Public Property De As String
    Public Property Para As String
    Public Property Asunto As String
    Public Property FechaRegistro As Date?
    Public Property FechaEnvio As Date?
    Public Property Estado As Integer
    Public Property MensajeCancelacion As String

End Class
