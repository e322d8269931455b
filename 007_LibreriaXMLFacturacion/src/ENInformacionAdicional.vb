''' <summary>
''' Información adicional del comprobante
''' </summary>
Public Class ENInformacionAdicional
    Public Property TipoGuia As String
End Class
