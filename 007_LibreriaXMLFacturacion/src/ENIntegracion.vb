''' <summary>
''' Tipo de integración con que llega el comprobante y nombre del archivo plano
''' </summary>
Public Class ENIntegracion
    Public Property TipoIntegracion As String
    Public Property ArchivoPlano As String
End Class
