''' <summary>
''' Mail that brought a received document: sender, subject and body.
''' </summary>
Public Class ENCorreo

    Public Property CorreoEmisor As String
    Public Property Asunto As String
    Public Property Cuerpo As String

End Class
