''' <summary>
''' Holds three String settings; nothing here validates or formats them.
''' </summary>
Public Class ENPuntoVentaConfiguracion
    Public Property Mac As String
    Public Property TipoIntegracion As String
    Public Property CodigoPuntoVenta As String
End Class
