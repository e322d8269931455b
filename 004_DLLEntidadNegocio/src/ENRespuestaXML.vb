''' <summary>
''' Answer of Obtener_XML: the file name and its bytes. Failures return Nothing instead.
''' </summary>
Public Class ENRespuestaXML

    Public Property NombreXML As String
    Public Property ArchivoXML As Byte()

End Class
