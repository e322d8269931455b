' Request inheriting ENSeguridad that holds RucEmisor and an integer CantidadResumen.
Namespace ConsultarRespuestaResumen
Public Class ENSConsultarRespuestaResumen
    Inherits ENSeguridad

    Public Property RucEmisor As String

    Public Property CantidadResumen As Integer

End Class
End Namespace
