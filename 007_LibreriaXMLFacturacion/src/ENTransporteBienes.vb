''' <summary>
''' Transporte de bienes de la detracción
''' </summary>
Public Class ENTransporteBienes
    Public Property PuntoOrigen As String
    Public Property PuntoDestino As String
    Public Property ConfiguracionVehicular As String
    Public Property NumeroMTC As String
    Public Property ValorReferencial As Double
End Class
