''' <summary>
''' Answer of RegistrarAdjunto. Archivos lists the rejected files with their reason.
''' </summary>
Public Class ENRRegistrarAdjunto

    Public Property Codigo As Integer
    Public Property Descripcion As String
    Public Property Archivos As List(Of String)

End Class
