''' <summary>
''' Result for one comprobante and its mails. The parameterless constructor creates an empty Correos
''' list and a blank Comprobante, while the code-and-message constructor leaves both Nothing.
''' </summary>
Public Class ENRespuestaEstadoCorreoComprobante

    Public Property Codigo As Integer
    Public Property Mensaje As String
    Public Property Comprobante As ENRespuestaComprobante
    Public Property Correos As List(Of ENCorreoConsulta)

    Public Sub New()
        Correos = New List(Of ENCorreoConsulta)
        Comprobante = New ENRespuestaComprobante
    End Sub

    Public Sub New(codigo As Integer, mensaje As String)
        Me.Codigo = codigo
        Me.Mensaje = mensaje
    End Sub
End Class
