''' <summary>
''' Pairs one error code with its description; ENRespuesta holds a list of these.
''' </summary>
Public Class ENRespuestaDetalle
    Public Property CodigoError() As String
    Public Property DescripcionError() As String
End Class
