''' <summary>
''' Answer of one summary in RecepcionarRespuestaResumen; it has the members of
''' ConsultarRespuestaResumen.ENResumenRespuesta.
''' </summary>
Public Class ENRespuestaResumen
    Inherits ConsultarRespuestaResumen.ENResumenRespuesta

End Class
