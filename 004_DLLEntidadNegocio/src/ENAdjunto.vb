''' <summary>
''' Holds an attachment as a file name paired with its raw bytes. Both properties just read and
''' write private fields without checks, so either stays Nothing until set.
''' </summary>
Public Class ENAdjunto

    Private _NombreAdjunto As String
    Private _ArchivoAdjunto As Byte()

    Public Property ArchivoAdjunto() As Byte()
        Get
            Return _ArchivoAdjunto
        End Get
        Set(ByVal Value As Byte())
            _ArchivoAdjunto = Value
        End Set
    End Property

    Public Property NombreAdjunto() As String
        Get
            Return _NombreAdjunto
        End Get
        Set(ByVal Value As String)
            _NombreAdjunto = Value
        End Set
    End Property

End Class
