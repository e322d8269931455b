''' <summary>
''' Resultado is the number of granted receipts, or -1 when the request failed.
''' </summary>
Public Class ENRespuestaOtorgamiento

    Public Property Resultado As Integer
    Public Property Mensaje As String
    Public Property ENComprobanteOtorgado As List(Of ENComprobanteOtorgado)

End Class
