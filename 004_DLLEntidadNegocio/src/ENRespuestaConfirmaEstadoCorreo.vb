''' <summary>
''' Code-and-message result; the two-argument constructor sets both, while the empty one leaves the
''' defaults.
''' </summary>
Public Class ENRespuestaConfirmaEstadoCorreo

    Public Property Codigo As Integer
    Public Property Mensaje As String

    Public Sub New()

    End Sub

    Public Sub New(codigo As Integer, mensaje As String)
        Me.Codigo = codigo
        Me.Mensaje = mensaje
    End Sub
End Class
