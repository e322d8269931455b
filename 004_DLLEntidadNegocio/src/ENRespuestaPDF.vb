''' <summary>
''' Answer of Obtener_PDF: the file name and its bytes. Failures return Nothing instead.
''' </summary>
Public Class ENRespuestaPDF

    Public Property NombrePDF As String
    Public Property ArchivoPDF As Byte()

End Class
