''' <summary>
''' Answer of ConsultarAdjunto: Respuesta 0 with the file, 1 when nothing was found, 2 on error.
''' </summary>
Public Class ENRespuestaAdjunto

    Public Property Respuesta As Integer
    Public Property Descripcion As String
    Public Property NombreAdjunto As String
    Public Property Archivo As Byte()

End Class
