''' <summary>
''' Status result that holds mail records and a count. The parameterless constructor creates an
''' empty Correos list, but the code-and-message constructor leaves Correos Nothing.
''' </summary>
Public Class ENRespuestaEstadoCorreo

    Public Property Codigo As Integer
    Public Property Mensaje As String
    Public Property Cantidad As Integer
    Public Property Correos As List(Of ENCorreoComprobanteConsulta)

    Public Sub New()
        Correos = New List(Of ENCorreoComprobanteConsulta)
    End Sub

    Public Sub New(codigo As Integer, mensaje As String)
        Me.Codigo = codigo
        Me.Mensaje = mensaje
    End Sub

End Class
